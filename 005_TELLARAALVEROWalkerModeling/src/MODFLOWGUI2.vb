''' <summary>
''' The MODFLOW dialog (Controller's MODFLOW button and the run). Each basin's model sits in its own
''' folder of the MODFLOW workspace: mason\tr9606.* and smith\smithtr9606.*. The MODFLOW program
''' (MODFLOW.exe) is the one next to this application.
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

    ''' <summary>
    ''' Cubic metres in an acre-foot, as MODFLOWInputs converts the network's flows.
    ''' </summary>
    Friend Const M3PerAF As Double = 1233.48184

    Public Sub New(ByVal prefs As ALVEROPreferences, ByVal iteration As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Prefs = prefs
        m_Iteration = iteration
        TextBoxMODSIMFile.Text = m_Prefs.GetActiveMODSIMFile()
        ' Opened from its button the dialog stays open after OK to show the run's messages.
        If Not iteration Then OK_Button.DialogResult = DialogResult.None
    End Sub

    ''' <summary>
    ''' The model of a basin without extension, e.g. MODFLOWWorkSpace\smith\smithtr9606; the folder and
    ''' file names are the ones MODFLOWOutput reads.
    ''' </summary>
    Public Shared Function ModelFile(ByVal prefs As ALVEROPreferences, ByVal basin As String) As String
        Dim name As String = "tr9606"
        If basin.ToLower() = "smith" Then name = "smithtr9606"
        Return prefs.MODFLOWWorkSpace & "\" & basin.ToLower() & "\" & name
    End Function

    ''' <summary>
    ''' Runs one basin's model; the basin name ("Mason" or "Smith") is the thread start argument.
    ''' </summary>
    Public Sub GW_MODFLOWRUNITERATION(ByVal basin As Object)
        Dim model As String = ModelFile(m_Prefs, CStr(basin)).Replace("\", IO.Path.DirectorySeparatorChar)
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MODFLOW.exe")
        RaiseEvent onMessageOUT("     Running MODFLOW " & CStr(basin) & ": " & model)
        Try
            Dim info As New ProcessStartInfo(exe, """" & model & ".nam""")
            info.UseShellExecute = False
            info.CreateNoWindow = True
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            info.WorkingDirectory = IO.Path.GetDirectoryName(model)
            Using run As Process = Process.Start(info)
                Dim output As String = run.StandardOutput.ReadToEnd() & run.StandardError.ReadToEnd()
                run.WaitForExit()
                RaiseEvent onMessageOUT("     " & output.Trim())
                If run.ExitCode <> 0 Then RaiseEvent onMessageOUT("  **** ERROR *****   MODFLOW " & CStr(basin) & " failed")
            End Using
        Catch ex As Exception
            ' This runs on its own thread, where an exception would end the program.
            RaiseEvent onMessageOUT("  **** ERROR *****   MODFLOW " & CStr(basin) & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the basin's budget and sums the river leakage of the cells listed for each river node in
    ''' the GeoMODSIM table MF_RiverCells (Basin, Row, Col, Mod_Name). Water leaving the aquifer is an
    ''' accretion of the node's 'ANN_Accretion…' link (the link into the node), water entering it a
    ''' depletion of its 'ANN_Deplet_From_…' link (the link out of the node), in acre-feet per time step.
    ''' </summary>
    Public Sub GW_RETFLOWITERATION(ByVal basin As String)
        Dim modflow As New MODFLOWUtil()
        AddHandler modflow.MessageOut, AddressOf OnModflowMessage
        modflow.AssignFileName(ModelFile(m_Prefs, basin), True)
        modflow.MODFLOWReadFlowData6()

        ' Volume rate to the river (m3/d) of each node and stress period.
        Dim toRiver As New Dictionary(Of String, Double())
        Dim geoDB As New MyDBUtils(m_Prefs.GetGeneralInfoRow("GeoMODSIM DB FIle"), False)
        For Each cell As DataRow In geoDB.GetTableFromDB("SELECT * FROM MF_RiverCells", "MF_RiverCells").Rows
            If String.Compare(CStr(cell("Basin")), basin, True) <> 0 Then Continue For
            Dim node As String = CStr(cell("Mod_Name"))
            If Not toRiver.ContainsKey(node) Then toRiver(node) = New Double(modflow.NumTS - 1) {}
            For ts As Integer = 1 To modflow.NumTS
                toRiver(node)(ts - 1) -= modflow.RiverFluxValue(ts, (cell("Row") - 1) * modflow.NumColumns + cell("Col"))
            Next
        Next

        If MODSIMOutputDS Then
            ReturnFlowsToOutput(TextBoxMODSIMFile.Text.Replace(".xy", "OUTPUT.mdb"), toRiver)
        Else
            ReturnFlowsToNetwork(TextBoxMODSIMFile.Text, toRiver)
        End If
        RaiseEvent onMessageOUT("     " & basin & " return flows: " & toRiver.Count & " river nodes")
    End Sub

    ''' <summary>
    ''' Accretions become the inflow of the accretion link's source node, depletions the demand of the
    ''' depletion link's end node.
    ''' </summary>
    Private Sub ReturnFlowsToNetwork(ByVal network As String, ByVal toRiver As Dictionary(Of String, Double()))
        Dim model As Model = ModelingMain.ReadNetwork(network)
        For Each node As String In toRiver.Keys
            Dim af(toRiver(node).Length - 1) As Double
            For ts As Integer = 0 To af.Length - 1
                af(ts) = toRiver(node)(ts) * model.timeStep.ToTimeSpan(model.StepDate(ts)).Days / M3PerAF
            Next
            For Each link As Melvorix.Modsim.ModsimModel.Link In model.Links_All
                If link.name.StartsWith("ANN_Accretion") AndAlso link.to.name = node Then
                    SetSeries(model, link.from.m.inflow, Array.ConvertAll(af, Function(v) Math.Max(v, 0)))
                ElseIf link.name.StartsWith("ANN_Deplet_From_") AndAlso link.from.name = node Then
                    SetSeries(model, link.to.m.demand, Array.ConvertAll(af, Function(v) Math.Max(-v, 0)))
                End If
            Next
        Next
        ModelingMain.WriteNetwork(model, network)
    End Sub

    ''' <summary>
    ''' Flow_MF of the return-flow links is the groundwater side's flow of that link and NetFlux_MF the
    ''' node's net flow to the river (accretion less depletion). A river link named 34… (the reaches
    ''' the scenario analysis compares) gets as NetFlux_MF the net flow of its downstream node's river
    ''' cells. LinksOutput is written back whole.
    ''' </summary>
    Private Sub ReturnFlowsToOutput(ByVal outputDB As String, ByVal toRiver As Dictionary(Of String, Double()))
        Dim db As New MyDBUtils(outputDB, False)
        Dim nodes As DataTable = db.GetTableFromDB("SELECT * FROM NodesInfo", "NodesInfo")
        Dim links As DataTable = db.GetTableFromDB("SELECT * FROM LinksInfo", "LinksInfo")
        Dim steps As DataTable = db.GetTableFromDB("SELECT * FROM TimeSteps", "TimeSteps")
        Dim flows As DataTable = db.GetTableFromDB("SELECT * FROM LinksOutput", "LinksOutput")
        For Each link As DataRow In links.Rows
            Dim name As String = CStr(link("LName"))
            Dim sign As Integer = 0
            Dim nodeNo As Object = Nothing
            If name.StartsWith("ANN_Accretion") Then sign = 1 : nodeNo = link("ToNode")
            If name.StartsWith("ANN_Deplet_From_") Then sign = -1 : nodeNo = link("FromNode")
            If name.StartsWith("34") Then nodeNo = link("ToNode")
            If nodeNo Is Nothing Then Continue For
            Dim found() As DataRow = nodes.Select("NNumber = " & CStr(nodeNo))
            If found.Length = 0 OrElse Not toRiver.ContainsKey(CStr(found(0)("NName"))) Then Continue For
            Dim rates() As Double = toRiver(CStr(found(0)("NName")))
            For Each flow As DataRow In flows.Select("LNumber = " & CStr(link("LNumber")))
                Dim ts As Integer = CInt(flow("TSIndex"))
                If ts >= rates.Length Then Continue For
                Dim af As Double = rates(ts) * CDate(steps.Select("TSIndex = " & ts)(0)("EndDate")).Day / M3PerAF
                If sign <> 0 Then flow("Flow_MF") = Math.Max(sign * af, 0)
                flow("NetFlux_MF") = af
            Next
        Next
        db.DeleteExistingTables("LinksOutput")
        db.CreateTableInDB(flows)
        db.InsertValuesInDBTable(flows)
    End Sub

    ''' <summary>
    ''' Replaces a node series by one value per time step of the network.
    ''' </summary>
    Friend Shared Sub SetSeries(ByVal model As Melvorix.Modsim.ModsimModel.Model, ByVal series As Melvorix.Modsim.ModsimModel.TimeSeries, ByVal values() As Double)
        series.dataTable.Rows.Clear()
        For ts As Integer = 0 To values.Length - 1
            series.dataTable.Rows.Add(model.StepDate(ts), values(ts))
        Next
    End Sub

    Private Sub OnModflowMessage(ByVal msg As String)
        RaiseEvent onMessageOUT(msg)
    End Sub

    ''' <summary>
    ''' In a run OK only marks the dialog ready. Opened from the MODFLOW button it runs both basins'
    ''' models and reads their return flows into the network in the box.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        GW_ITERATIONREADY = True
        If m_Iteration Then Return
        Me.Cursor = Cursors.WaitCursor
        Try
            For Each basin As String In New String() {"Mason", "Smith"}
                GW_MODFLOWRUNITERATION(basin)
                If IO.File.Exists(TextBoxMODSIMFile.Text) Then GW_RETFLOWITERATION(basin)
            Next
        Catch ex As Exception
            RaiseEvent onMessageOUT("  **** ERROR *****   " & ex.Message)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub ShowMessage(ByVal msg As String) Handles Me.onMessageOUT
        If Not TextBoxLog.IsHandleCreated OrElse TextBoxLog.InvokeRequired Then Return
        TextBoxLog.AppendText(msg & vbCrLf)
    End Sub

End Class
