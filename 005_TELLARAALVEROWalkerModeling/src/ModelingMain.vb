''' <summary>
''' The MODSIM dialog. Controller opens it from the MODSIM button, and for a run it reads the run
''' type and calibration network and calls the network preparation steps. Those steps belong to
''' issue 7.
''' </summary>
Public Class ModelingMain
    Private m_Prefs As ALVEROPreferences
    Private m_Iteration As Boolean

    Public Event onMessageOUT(ByVal msg As String)

    Public Sub New(ByVal prefs As ALVEROPreferences, ByVal iteration As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Prefs = prefs
        m_Iteration = iteration
    End Sub

    Public Sub CreateSubHRUs(ByVal MODSIMFile As String)
        Throw New NotImplementedException("ModelingMain.CreateSubHRUs is issue 7")
    End Sub

    Public Sub LoadMODSIMTimeSeries(ByVal MODSIMFile As String)
        Throw New NotImplementedException("ModelingMain.LoadMODSIMTimeSeries is issue 7")
    End Sub

    Public Sub MODSIMProcessFlood(ByVal MODSIMFile As String)
        Throw New NotImplementedException("ModelingMain.MODSIMProcessFlood is issue 7")
    End Sub

    Public Sub MODSIMProcessWRights(ByVal MODSIMFile As String, ByVal WRCostOption As Boolean)
        Throw New NotImplementedException("ModelingMain.MODSIMProcessWRights is issue 7")
    End Sub

    Public Sub MODSIMITERATION(ByVal MODSIMFile As String)
        Throw New NotImplementedException("ModelingMain.MODSIMITERATION is issue 7")
    End Sub

End Class
