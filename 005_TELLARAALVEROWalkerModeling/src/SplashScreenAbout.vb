''' <summary>
''' The start splash (isAbout False) and the About box (isAbout True). Controller shows it,
''' blocks, and closes it, so it has no buttons.
''' </summary>
Public Class SplashScreenAbout

    Public Sub New(ByVal isAbout As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LabelTitle.Text = My.Application.Info.Title
        LabelVersion.Text = "Version " & My.Application.Info.Version.ToString
        If isAbout Then
            Me.Text = "About " & My.Application.Info.Title
            LabelStatus.Text = My.Application.Info.Description
        Else
            LabelStatus.Text = "Loading ..."
        End If

    End Sub

    ''' <summary>
    ''' The callers block the UI thread right after Show and Update. The window's first events
    ''' are handled here, once it is mapped, so that it is drawn before that.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value)
        If value Then
            For i As Integer = 1 To 10
                Application.DoEvents()
                System.Threading.Thread.Sleep(20)
            Next
        End If
    End Sub

End Class
