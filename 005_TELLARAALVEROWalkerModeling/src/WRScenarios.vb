''' <summary>
''' The water-rights scenarios dialog. Controller shows it before a run and reads WRCostOption.
''' Loading and editing the scenario's water rights belong to issue 7.
''' </summary>
Public Class WRScenarios
    Private m_Prefs As ALVEROPreferences
    Private m_Iteration As Boolean

    ''' <summary>
    ''' True when transferred water rights are given zero cost.
    ''' </summary>
    Public WRCostOption As Boolean

    Public Event onMessageOUT(ByVal msg As String)

    Public Sub New(ByVal prefs As ALVEROPreferences, ByVal iteration As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Prefs = prefs
        m_Iteration = iteration
    End Sub

    Public Sub loadScenarioWRInfo()
        Throw New NotImplementedException("WRScenarios.loadScenarioWRInfo is issue 7")
    End Sub

End Class
