''' <summary>
''' The HRU water-balance dialog. Controller sets its MODSIM file and runs the balance steps
''' through it; those steps belong to issue 8.
''' </summary>
Public Class HRUBalanceGUI
    Private m_Prefs As ALVEROPreferences
    Private m_ScnName As String
    Private m_Iteration As Boolean

    Public WB_ITERATIONREADY As Boolean = False

    Public Event onMessageOUT(ByVal msg As String)

    Public Sub New(ByVal prefs As ALVEROPreferences, ByVal scenarioName As String, ByVal iteration As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Prefs = prefs
        m_ScnName = scenarioName
        m_Iteration = iteration
    End Sub

    Public Shared Function CreateAccessDatabase(ByVal DatabaseFullPath As String) As Boolean
        Return Controller.CreateAccessDatabase(DatabaseFullPath)
    End Function

    Public Shared Sub CreateUpdateQueryinDB(ByVal m_db As MyDBUtils, ByVal query As String, ByVal queryName As String)
        Controller.CreateUpdateQueryinDB(m_db, query, queryName)
    End Sub

    Public Sub LoadFastReturns(ByVal MODSIMFile As String)
        Throw New NotImplementedException("HRUBalanceGUI.LoadFastReturns is issue 8")
    End Sub

    Public Sub LoadMODSIMFile(ByVal MODSIMFile As String)
        Throw New NotImplementedException("HRUBalanceGUI.LoadMODSIMFile is issue 8")
    End Sub

    Public Sub GetRCHFileMason()
        Throw New NotImplementedException("HRUBalanceGUI.GetRCHFileMason is issue 8")
    End Sub

    Public Sub GetRCHFileSmith()
        Throw New NotImplementedException("HRUBalanceGUI.GetRCHFileSmith is issue 8")
    End Sub

    Public Sub WATERBALANCEITERATION(ByVal MODSIMFile As String)
        Throw New NotImplementedException("HRUBalanceGUI.WATERBALANCEITERATION is issue 8")
    End Sub

    Public Sub WATERBALANCEITERATIONSFR()
        Throw New NotImplementedException("HRUBalanceGUI.WATERBALANCEITERATIONSFR is issue 8")
    End Sub

End Class
