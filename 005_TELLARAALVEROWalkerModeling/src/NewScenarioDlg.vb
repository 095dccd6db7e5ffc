Public Class NewScenarioDlg

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        DialogResult = Windows.Forms.DialogResult.OK
        Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()

    End Sub

    ''' <summary>
    ''' Every item in m_objects must convert to String. An empty collection leaves the list empty.
    ''' </summary>
    Public Sub New(ByVal m_objects As Collection)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        For Each Scenario As String In m_objects

            ' Items keep the collection's order.
            ComboBoxScenarios.Items.Add(Scenario)

        Next

    End Sub

End Class
