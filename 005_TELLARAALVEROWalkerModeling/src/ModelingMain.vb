''' <summary>
''' The MODSIM dialog: the run type (SIM or CAL) and the calibration network that the scenario
''' analysis compares with. For a run, Controller calls its network preparation steps and the
''' MODSIM run on the active network file; opened from the MODSIM button, OK runs them on the
''' network in its box. Each step reads that file, changes it and writes it
''' back. The data comes from ScenarioInfo.mdb and the GeoMODSIM database named in GeneralINFO
''' (its layout: Schema/GeoMODSIM.sql).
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
        TextBoxCALNetwork.Text = m_Prefs.GetLastCALNetwork()
        TextBoxMODSIMFile.Text = m_Prefs.GetActiveMODSIMFile()
        ' Opened from its button the dialog stays open after OK to show the run's messages.
        If Not iteration Then OK_Button.DialogResult = DialogResult.None
    End Sub

    ''' <summary>
    ''' The sub-HRUs listed in &lt;Scenario&gt;_SubPolys2Disable are switched off: the links into
    ''' the demand node of that name get capacity 0, so later steps that reload demands keep it off.
    ''' </summary>
    Public Sub CreateSubHRUs(ByVal MODSIMFile As String)
        Dim model As Model = ReadNetwork(MODSIMFile)
        Dim m_db As New MyDBUtils(m_Prefs.m_ScnDB, False)
        For Each row As DataRow In m_db.GetTableFromDB("SELECT * FROM [" & m_Prefs.m_ScnName & "_SubPolys2Disable];", "SubPolys").Rows
            Dim subHRU As Node = model.FindNode(CStr(row("SubPolyID")))
            If subHRU Is Nothing Then
                RaiseEvent onMessageOUT("     Sub-HRU not in the network: " & CStr(row("SubPolyID")))
                Continue For
            End If
            Dim inflows As LinkList = subHRU.InflowLinks
            While inflows IsNot Nothing
                inflows.link.mlInfo.hi = 0
                inflows = inflows.next
            End While
            RaiseEvent onMessageOUT("     Sub-HRU switched off: " & subHRU.name)
        Next
        WriteNetwork(model, MODSIMFile)
    End Sub

    ''' <summary>
    ''' The nodes' inflow and demand series of the run period come from the GeoMODSIM database's
    ''' TIMESERIES (FEATUREID is the node name, one value a time step) and TSTYPEINFO (DataType
    ''' 'Inflow' or 'Demand'). A node without rows keeps the series it has.
    ''' </summary>
    Public Sub LoadMODSIMTimeSeries(ByVal MODSIMFile As String)
        Dim model As Model = ReadNetwork(MODSIMFile)
        Dim runEnd As Date = model.StepDate(model.NumberOfTimeSteps)
        Dim query As String = "SELECT TIMESERIES.FEATUREID, TSTYPEINFO.DataType, TIMESERIES.TSDATETIME, TIMESERIES.TSVALUE"
        query += " FROM TIMESERIES INNER JOIN TSTYPEINFO ON TIMESERIES.TSTYPEID = TSTYPEINFO.TSTypeID"
        query += " ORDER BY TIMESERIES.FEATUREID, TIMESERIES.TSDATETIME;"
        Dim loaded As New List(Of TimeSeries)
        For Each row As DataRow In GeoMODSIMDB().GetTableFromDB(query, "TimeSeries").Rows
            Dim n As Node = model.FindNode(CStr(row("FEATUREID")))
            If n Is Nothing OrElse CDate(row("TSDATETIME")) < model.TimeStepStart OrElse CDate(row("TSDATETIME")) >= runEnd Then Continue For
            Dim series As TimeSeries
            Select Case CStr(row("DataType"))
                Case "Inflow"
                    series = n.m.inflow
                Case "Demand"
                    series = n.m.demand
                Case Else
                    Continue For
            End Select
            If Not loaded.Contains(series) Then
                series.dataTable.Rows.Clear()
                loaded.Add(series)
            End If
            series.dataTable.Rows.Add(CDate(row("TSDATETIME")), CDbl(row("TSVALUE")))
        Next
        RaiseEvent onMessageOUT("     Time series loaded: " & loaded.Count)
        WriteNetwork(model, MODSIMFile)
    End Sub

    ''' <summary>
    ''' Each flood-diversion link ('F:' name) listed in the GeoMODSIM database's FloodDiversions
    ''' gets that row's Capacity as its upper bound for the run.
    ''' </summary>
    Public Sub MODSIMProcessFlood(ByVal MODSIMFile As String)
        Dim model As Model = ReadNetwork(MODSIMFile)
        For Each row As DataRow In GeoMODSIMDB().GetTableFromDB("SELECT * FROM FloodDiversions;", "FloodDiversions").Rows
            Dim flood As Link = model.FindLink(CStr(row("LName")))
            If flood Is Nothing OrElse Not flood.name.StartsWith("F:") Then
                RaiseEvent onMessageOUT("     Flood diversion link not in the network: " & CStr(row("LName")))
                Continue For
            End If
            flood.mlInfo.hi = CLng(Math.Round(CDbl(row("Capacity")) * model.ScaleFactor))
        Next
        WriteNetwork(model, MODSIMFile)
    End Sub

    ''' <summary>
    ''' Each decree link ('D:' name) listed in the GeoMODSIM database's WaterRights gets the cost of
    ''' its right's priority, 10 * Priority - 10000 (lower numbers are senior and served first). A
    ''' right listed in &lt;Scenario&gt;_WR_Transferred gets cost 0 when zeroCostTransfers is set.
    ''' </summary>
    Public Sub MODSIMProcessWRights(ByVal MODSIMFile As String, ByVal zeroCostTransfers As Boolean)
        Dim model As Model = ReadNetwork(MODSIMFile)
        Dim m_db As New MyDBUtils(m_Prefs.m_ScnDB, False)
        Dim transferred As New List(Of String)
        For Each row As DataRow In m_db.GetTableFromDB("SELECT * FROM [" & m_Prefs.m_ScnName & "_WR_Transferred];", "WRTransferred").Rows
            transferred.Add(CStr(row("WRID")))
        Next
        For Each row As DataRow In GeoMODSIMDB().GetTableFromDB("SELECT * FROM WaterRights;", "WaterRights").Rows
            Dim decree As Link = model.FindLink(CStr(row("LName")))
            If decree Is Nothing OrElse Not decree.name.StartsWith("D:") Then
                RaiseEvent onMessageOUT("     Decree link not in the network: " & CStr(row("LName")))
                Continue For
            End If
            If zeroCostTransfers AndAlso transferred.Contains(CStr(row("WRID"))) Then
                decree.mlInfo.cost = 0
            Else
                decree.mlInfo.cost = 10 * CLng(row("Priority")) - 10000
            End If
        Next
        WriteNetwork(model, MODSIMFile)
    End Sub

    ''' <summary>
    ''' Runs MODSIM on the network, which writes &lt;network&gt;OUTPUT.mdb beside it.
    ''' </summary>
    Public Sub MODSIMITERATION(ByVal MODSIMFile As String)
        Dim model As Model = ReadNetwork(MODSIMFile)
        AddHandler model.OnMessage, AddressOf ModelMessage
        AddHandler model.OnModsimError, AddressOf ModelMessage
        Modsim.RunSolver(model)
    End Sub

    Private Sub ModelMessage(ByVal msg As String)
        RaiseEvent onMessageOUT(msg)
    End Sub

    ''' <summary>
    ''' In a run OK only closes the dialog. Opened from the MODSIM button it prepares the network in
    ''' the box and runs MODSIM on it.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        If m_Iteration Then Return
        Dim network As String = TextBoxMODSIMFile.Text
        If Not IO.File.Exists(network) Then
            RaiseEvent onMessageOUT("  **** ERROR *****   No MODSIM network " & network)
            Return
        End If
        Me.Cursor = Cursors.WaitCursor
        Try
            CreateSubHRUs(network)
            LoadMODSIMTimeSeries(network)
            MODSIMProcessFlood(network)
            MODSIMProcessWRights(network, False)
            MODSIMITERATION(network)
        Catch ex As Exception
            RaiseEvent onMessageOUT("  **** ERROR *****   " & ex.Message)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub ShowMessage(ByVal msg As String) Handles Me.onMessageOUT
        If Not TextBoxLog.IsHandleCreated OrElse TextBoxLog.InvokeRequired Then Return
        TextBoxLog.AppendText(msg & vbCrLf)
    End Sub

    Private Function GeoMODSIMDB() As MyDBUtils
        Return New MyDBUtils(m_Prefs.GetGeneralInfoRow("GeoMODSIM DB FIle"), False)
    End Function

    Friend Shared Function ReadNetwork(ByVal MODSIMFile As String) As Model
        Dim model As New Model()
        XYFileReader.Read(model, MODSIMFile)
        Return model
    End Function

    Friend Shared Sub WriteNetwork(ByVal model As Model, ByVal MODSIMFile As String)
        XYFileWriter.Write(model, MODSIMFile, XYFileWriter.CompressionLevelTypes.Save_Everything, OutputVersionType.Latest)
    End Sub

End Class
