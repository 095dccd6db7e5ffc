''' <summary>
''' The water-rights scenarios dialog. It shows the water rights transferred in the active scenario
''' (the rows of &lt;Scenario&gt;_WR_Transferred in ScenarioInfo.mdb, one WRID a row), saves the
''' edits on OK, and holds the option of giving the transferred rights zero cost in the network.
''' </summary>
Public Class WRScenarios
    Private m_Prefs As ALVEROPreferences
    Private m_Iteration As Boolean
    Private m_WRTable As DataTable

    Public Event onMessageOUT(ByVal msg As String)

    Public Sub New(ByVal prefs As ALVEROPreferences, ByVal iteration As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Prefs = prefs
        m_Iteration = iteration
    End Sub

    ''' <summary>
    ''' True when transferred water rights are given zero cost (the dialog's check box).
    ''' </summary>
    Public ReadOnly Property WRCostOption() As Boolean
        Get
            Return WRCostOptionCheckBox.Checked
        End Get
    End Property

    ''' <summary>
    ''' The grid is filled from the table, not bound to it: Mono's DataGridView throws when a row is
    ''' added on the new-row line of a bound grid. OK reads the grid back into the table.
    ''' </summary>
    Public Sub loadScenarioWRInfo()
        Dim tableName As String = m_Prefs.m_ScnName & "_WR_Transferred"
        Dim m_db As New MyDBUtils(m_Prefs.m_ScnDB, False)
        m_WRTable = m_db.GetTableFromDB("SELECT * FROM [" & tableName & "];", tableName)
        DataGridViewWR.Columns.Clear()
        For Each column As DataColumn In m_WRTable.Columns
            DataGridViewWR.Columns.Add(column.ColumnName, column.ColumnName)
        Next
        For Each row As DataRow In m_WRTable.Rows
            DataGridViewWR.Rows.Add(row.ItemArray)
        Next
        RaiseEvent onMessageOUT("     Water rights transferred in " & m_Prefs.m_ScnName & ": " & m_WRTable.Rows.Count)
    End Sub

    ''' <summary>
    ''' Controller shows the form, hides it and then shows it modally. Mono leaves a form shown
    ''' that way disabled, so it is enabled again when it becomes visible as a dialog.
    ''' </summary>
    Private Sub WRScenarios_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible AndAlso Me.Modal Then Me.Enabled = True
    End Sub

    ''' <summary>
    ''' The table is written back whole: its rows are deleted and the edited rows inserted.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If m_WRTable Is Nothing Then Exit Sub
        DataGridViewWR.EndEdit()
        m_WRTable.Rows.Clear()
        For Each gridRow As DataGridViewRow In DataGridViewWR.Rows
            Dim values(m_WRTable.Columns.Count - 1) As Object
            For Each cell As DataGridViewCell In gridRow.Cells
                values(cell.ColumnIndex) = cell.Value
            Next
            m_WRTable.Rows.Add(values)
        Next
        ' A blank row left by the grid's new-row line is not saved, nor one whose WRID was erased.
        For Each row As DataRow In m_WRTable.Select("WRID IS NULL OR WRID = ''")
            row.Delete()
        Next
        m_WRTable.AcceptChanges()
        ' A WRID listed twice is saved once.
        m_WRTable = m_WRTable.DefaultView.ToTable(True)
        Dim m_db As New MyDBUtils(m_Prefs.m_ScnDB, False)
        m_db.ExecuteQuery("DELETE FROM [" & m_WRTable.TableName & "];", False)
        m_db.InsertValuesInDBTable(m_WRTable)
        RaiseEvent onMessageOUT("     Saved " & m_WRTable.Rows.Count & " transferred water rights of " & m_Prefs.m_ScnName)
    End Sub

End Class
