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

End Class
