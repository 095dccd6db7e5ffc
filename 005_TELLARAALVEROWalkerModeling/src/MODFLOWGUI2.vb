''' <summary>
''' The MODFLOW dialog (Controller's MODFLOW button and the run). Controller reads its flags and
''' runs the groundwater models and return flows through it; those runs belong to issue 8.
''' </summary>
Public Class MODFLOWGUI2
    Private m_Prefs As ALVEROPreferences
    Private m_Iteration As Boolean

    Public GW_ITERATIONREADY As Boolean = False
    ''' <summary>
    ''' True when the return flows are also written to the MODSIM output database.
    ''' </summary>
    Public MODSIMOutputDS As Boolean = False
    Public transfWRZeroCost As Boolean = False

    Public Event onMessageOUT(ByVal msg As String)

    Public Sub New(ByVal prefs As ALVEROPreferences, ByVal iteration As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Prefs = prefs
        m_Iteration = iteration
    End Sub

    ''' <summary>
    ''' Runs one basin's model; the basin name ("Mason" or "Smith") is the thread start argument.
    ''' </summary>
    Public Sub GW_MODFLOWRUNITERATION(ByVal basin As Object)
        Throw New NotImplementedException("MODFLOWGUI2.GW_MODFLOWRUNITERATION is issue 8")
    End Sub

    Public Sub GW_RETFLOWITERATION(ByVal basin As String)
        Throw New NotImplementedException("MODFLOWGUI2.GW_RETFLOWITERATION is issue 8")
    End Sub

End Class
