' The surface-water steps: the water-rights dialog, the MODSIM dialog's network
' preparation and run, and Execute with the convergence check and scenario analysis; then the run
' rules they rest on. The workspace is made from the shipped schemas (Schema/*.sql).
<Collection("Workspace registry")>
Public Class SurfaceWaterTests
    Implements IDisposable

    Private ReadOnly ws As String = Path.Combine(Path.GetTempPath(), "swtest_" & Guid.NewGuid().ToString("N"))
    Private ctl As Controller

    ' River water goes to A, B and the sub-HRU Sub by decree ('D:'), to A also by flood ('F:').
    Private Shared ReadOnly Network As String = String.Join(vbLf, {
        "network start=2000-10-01 steps=2 timestep=Monthly units=AF/month scale=1 maxit=5",
        "node River NonStorage inflow=1", "node Acc NonStorage inflow=10", "node Gains NonStorage inflow=3",
        "node A Demand demand=1 priority=10", "node B Demand demand=1 priority=10", "node Sub Demand demand=1 priority=10",
        "node GW Sink", "node Losses Sink", "node Out Sink",
        "link D:A River A hi=45", "link F:A River A hi=0 cost=1", "link D:B River B", "link D:Sub River Sub",
        "link ANN_Accretion_R Acc River", "link ANN_Deplet_From_R River GW lo=4 hi=6 cost=1",
        "link Wab_CalibSupply Gains River", "link Wab_CalibSink River Losses lo=2 hi=2", "link River_Out River Out",
        "node FR_Ditch NonStorage inflow=2", "node Fremont NonStorage inflow=5", "node EFork Demand demand=7 priority=10",
        "link FR_Ditch_Out FR_Ditch Out", "link Fremont_Out Fremont Out"})

    ''' <summary>
    ''' Baseline with base network Net.xy, WR_A transferred, Sub disabled; the GeoMODSIM database
    ''' with the series (the September value lies before the run), rights, flood capacity and gauge.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(ws & "/ALVERO")
        Directory.CreateDirectory(ws & "/MODSIM")
        File.WriteAllText(ws & "/MODSIM/Net.xy", Network)
        Sql("ScenarioInfo", Schema("ScenarioInfo") &
            "UPDATE Scenarios SET MODSIMBaseNet = '.\MODSIM\Net.xy';" &
            "INSERT INTO Baseline_WR_Transferred VALUES ('WR_A'); INSERT INTO Baseline_SubPolys2Disable VALUES ('Sub');")
        Sql("GeoMODSIM", Schema("GeoMODSIM") &
            "INSERT INTO TIMESERIES VALUES ('River', 1, '2000-09-01 00:00:00', 999), ('River', 1, '2000-10-01 00:00:00', 100), ('River', 1, '2000-11-01 00:00:00', 60);" &
            "INSERT INTO TIMESERIES VALUES ('A', 2, '2000-10-01 00:00:00', 50), ('A', 2, '2000-11-01 00:00:00', 50), ('B', 2, '2000-10-01 00:00:00', 40), ('Sub', 2, '2000-10-01 00:00:00', 30);" &
            "INSERT INTO WaterRights VALUES ('WR_A', 'D:A', 1), ('WR_B', 'D:B', 2), ('WR_S', 'D:Sub', 3);" &
            "INSERT INTO FloodDiversions VALUES ('F:A', 5); INSERT INTO modsim_gauges VALUES ('Wab');")
        Sql("ObservedData", Schema("ObservedData") & "INSERT INTO TIMESERIES VALUES ('A', 1, '2000-10-01 00:00:00', 44);")
        Sql("ScenarioAnalysis", Schema("ScenarioAnalysis"))
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("WalkerPreferences").SetValue("Workspace", ws)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Control.CheckForIllegalCrossThreadCalls = False
        If ctl IsNot Nothing Then ctl.Dispose()
        Directory.Delete(ws, True)
    End Sub

    ''' <summary>Runs SQL on ws/ALVERO/name.mdb, or on the file named, and returns the first column of
    ''' every row.</summary>
    Private Function Sql(ByVal name As String, ByVal text As String) As List(Of Object)
        Dim rows As New List(Of Object)
        Using cn As New SqliteConnection("Data Source=" & If(name.Contains("/"), name, ws & "/ALVERO/" & name & ".mdb"))
            cn.Open()
            Using rd = New SqliteCommand(text, cn).ExecuteReader()
                While rd.Read()
                    rows.Add(rd(0))
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>The first column of the query's rows as text.</summary>
    Private Function Texts(ByVal name As String, ByVal text As String) As String()
        Return Sql(name, text).Select(Function(v) CStr(v)).ToArray()
    End Function

    ''' <summary>Flow of a link in each time step of an output database.</summary>
    Private Function Flows(ByVal output As String, ByVal link As String) As Double()
        Return Sql(output.Replace("\", "/"), "SELECT Flow FROM LinksOutput JOIN LinksInfo USING (LNumber) WHERE LName = '" & link & "' ORDER BY TSIndex").Select(Function(v) CDbl(v)).ToArray()
    End Function

    <Fact>
    Public Sub WaterRightsDialogShowsAndSavesTheScenariosTransfers()
        Sql("ScenarioInfo", "INSERT INTO Baseline_WR_Transferred VALUES ('WR_S');")
        Dim prefs As New ALVEROPreferences(False)
        Dim dlg As New WRScenarios(prefs, True)
        Dim shown As String() = Nothing
        WhenShown(Of WRScenarios)(Sub(d)
                                      Dim grid = Find(Of DataGridView)(d, "DataGridViewWR")
                                      shown = grid.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells("WRID").Value)).ToArray()
                                      ' On the grid's new-row line, as a user does: WR_B with Enter, a WRID
                                      ' typed and erased, then WR_A, already listed, left without Enter.
                                      For Each typed As String() In {({"WR_B"}), ({"WR_X", ""}), ({"WR_A"})}
                                          grid.CurrentCell = grid.Rows(grid.NewRowIndex).Cells("WRID")
                                          grid.BeginEdit(True)
                                          For Each text As String In typed
                                              grid.EditingControl.Text = text
                                          Next
                                          If typed(0) <> "WR_A" Then grid.EndEdit()
                                      Next
                                      Find(Of CheckBox)(d, "WRCostOptionCheckBox").Checked = True
                                      Find(Of Button)(d, "OK_Button").PerformClick()
                                  End Sub)
        ' As Controller does: shown to load, hidden, then shown as a dialog.
        dlg.Show()
        dlg.loadScenarioWRInfo()
        dlg.Visible = False
        Assert.Equal(DialogResult.OK, dlg.ShowDialog())

        Assert.Equal({"WR_A", "WR_S"}, shown)
        ' Neither the erased row nor the second WR_A is saved, and no right is lost.
        Assert.Equal({"WR_A", "WR_B", "WR_S"}, Texts("ScenarioInfo", "SELECT WRID FROM Baseline_WR_Transferred ORDER BY WRID"))
        Assert.True(dlg.WRCostOption)
    End Sub

    ''' <summary>
    ''' The MODSIM button's dialog: OK on a missing network reports it; on the network in its box it
    ''' runs each step, then MODSIM: the sub-HRU gets nothing, October's inflow is 100 (+ 10 accretion
    ''' + 3 gains, 17 left after 4 + 2 + 40 + 50), F:A carries up to its capacity of 5, and in
    ''' November's shortage (67 left) the senior right WR_A, at its priority cost, takes 45 before B's
    ''' 22 and the flood link none.
    ''' </summary>
    <Fact>
    Public Sub ModsimDialogPreparesTheNetworkInItsBoxAndRunsIt()
        Sql("ScenarioInfo", "INSERT INTO ScenariosINFO (Scenario, RunType, currentFile) VALUES ('Baseline', 'CAL', '.\MODSIM\Baseline\Net_Baseline1_CALOUTPUT.mdb');")
        Dim prefs As New ALVEROPreferences(False)
        Dim net As String = prefs.GetActiveMODSIMFile()
        Dim log As String = ""
        WhenShown(Of ModelingMain)(Sub(m)
                                       Find(Of Button)(m, "OK_Button").PerformClick()
                                       File.Copy(prefs.GetScenarioInfoRow("MODSIMBaseNet"), net)
                                       Find(Of Button)(m, "OK_Button").PerformClick()
                                       log = Find(Of TextBox)(m, "TextBoxLog").Text
                                       m.Close()
                                   End Sub)
        Dim msgui As New ModelingMain(prefs, False)
        Assert.Equal(ws & "\MODSIM\Baseline\Net_Baseline1_CAL.xy", Find(Of TextBox)(msgui, "TextBoxCALNetwork").Text)
        msgui.ShowDialog()

        Assert.StartsWith("  **** ERROR *****   No MODSIM network " & net, log)
        Assert.Contains("Output written to", log)
        Dim output As String = net.Replace(".xy", "OUTPUT.mdb")
        Assert.Equal({0.0, 0.0}, Flows(output, "D:Sub"))
        Assert.Equal({40.0, 22.0}, Flows(output, "D:B"))
        Assert.Equal({45.0, 45.0}, Flows(output, "D:A"))
        Assert.Equal({5.0, 0.0}, Flows(output, "F:A"))
        Assert.Equal({17.0, 0.0}, Flows(output, "River_Out"))
    End Sub

    ''' <summary>
    ''' Execute twice with the surface-water steps: each iterates until converged, two passes (the
    ''' second finds no change); the second, a SIM run with the analysis, compares with the first's
    ''' CAL output. TotDemShortage: Sub 30 in October, A 23 + Sub 30 in November, EFork 7 in both;
    ''' gauge 2 x (3 - 2). Only FR_Ditch, not Fremont, is a fast return, and EFork is no EF_ node.
    ''' </summary>
    <Fact>
    Public Sub ExecuteIteratesTheSurfaceWaterStepsUntilConvergedAndAnalyses()
        ' A control of the form or its dialogs touched from the run's thread throws, as on Windows.
        Control.CheckForIllegalCrossThreadCalls = True
        ctl = New Controller()
        ctl.Show()
        Dim tree = Find(Of TreeView)(ctl, "TreeViewIterSteps")
        For Each name As String In {"SW_Ret.Flows", "SW_ImpFastReturns", "SW_Ret.FlowsOUTPUT", "WaterBalance", "GW"}
            tree.Nodes.Find(name, True)(0).Checked = False
        Next
        For Each runType As String In {"CAL", "SIM"}
            Find(Of CheckBox)(ctl, "CheckBoxAnalysis").Checked = (runType = "SIM")
            Dim cal As Boolean = (runType = "CAL")
            WhenShown(Of WRScenarios)(Sub(d)
                                          Find(Of CheckBox)(d, "WRCostOptionCheckBox").Checked = True
                                          WhenShown(Of ModelingMain)(Sub(m)
                                                                         Find(Of RadioButton)(m, "RadioButtonCalibration").Checked = cal
                                                                         WhenShown(Of HRUBalanceGUI)(Sub(h)
                                                                                                         WhenShown(Of MODFLOWGUI2)(Sub(g) g.AcceptButton.PerformClick())
                                                                                                         h.AcceptButton.PerformClick()
                                                                                                     End Sub)
                                                                         Find(Of Button)(m, "OK_Button").PerformClick()
                                                                     End Sub)
                                          Find(Of Button)(d, "OK_Button").PerformClick()
                                      End Sub)
            Find(Of Button)(ctl, "ButtonSimulate").PerformClick()
            ' The run ends with its "Simulation Finished." box, answered here; the controller's timer
            ' then shows Done. A dialog keeps the message loop running until then.
            Dim status = Find(Of StatusStrip)(ctl, "StatusStrip1").Items("ToolStripStatusLabelStatus")
            Dim waiter As New Form With {.ShowInTaskbar = False}
            Dim watch = Diagnostics.Stopwatch.StartNew()
            Dim poll As New Timer With {.Interval = 100}
            AddHandler poll.Tick, Sub()
                                      For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToList()
                                          box.BeginInvoke(New MethodInvoker(AddressOf box.Close))
                                      Next
                                      If status.Text = " Done." OrElse watch.Elapsed.TotalSeconds > 240 Then
                                          poll.Stop()
                                          waiter.Close()
                                      End If
                                  End Sub
            poll.Start()
            waiter.ShowDialog()
            Assert.Equal(" Done.", status.Text)
        Next

        Dim runs = Texts("ScenarioInfo", "SELECT RunType || ' ' || ifnull(RunIndex, '-') || ' ' || currentFile || ' ' || ifnull(previousFile, '-') || ' ' || ifnull(MaxOfdiff, '-') || ' ' || ifnull(TotDemShortage, '-') || ' ' || ifnull(MS_NetGaugeFlow, '-') FROM ScenariosINFO ORDER BY RunID")
        Assert.Equal({"CAL 0 .\MODSIM\Baseline\Net_Baseline1_CALOUTPUT.mdb  - - -",
                      "CAL 1 .\MODSIM\Baseline\Net_Baseline2_CALOUTPUT.mdb .\MODSIM\Baseline\Net_Baseline1_CALOUTPUT.mdb 0.0 97.0 2.0",
                      "SIM 0 .\MODSIM\Baseline\Net_Baseline3_SIMOUTPUT.mdb  - - -",
                      "SIM 1 .\MODSIM\Baseline\Net_Baseline4_SIMOUTPUT.mdb .\MODSIM\Baseline\Net_Baseline3_SIMOUTPUT.mdb 0.0 97.0 2.0"}, runs)
        Dim analysis As String = ws & "/ALVERO/ScenarioAnalysis.mdb"
        Dim dbu As New Melvorix.GEODSS.ANNGeoInputs.MyDBUtils(analysis, False)
        Assert.Equal({"FR_Ditch", "FR_Ditch"}, dbu.GetTableFromDB("SELECT * FROM FastResponseSCEN", "fr").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NName"))))
        Assert.Equal({"A", "EFork", "EFork", "Sub", "Sub"}, dbu.GetTableFromDB("SELECT * FROM DemandShortageScenario ORDER BY NName", "short").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NName"))))
        Assert.Equal({"A Decree 45.0", "A Flood 5.0"}, Texts(analysis, "SELECT NName || ' ' || WID || ' ' || SumOfFlow FROM DiversionMODSIMcal WHERE Month = 10 AND NName = 'A' ORDER BY WID"))
        Assert.Equal({"A 44.0 Decree"}, Texts(analysis, "SELECT FEATUREID || ' ' || SumOfFlowMEAS || ' ' || DataType FROM DiversionMEASURED"))
        Dim compared = dbu.GetTableFromDB("SELECT * FROM TimeSeriesComparisoncal", "cmp")
        Assert.Equal({"A Decree 45 44 1"}, compared.Rows.Cast(Of DataRow).Select(Function(r) r("NName") & " " & r("WID") & " " & r("MODSIM") & " " & r("MEASURED") & " " & r("Difference")))
    End Sub

    ''' <summary>
    ''' A run's previous file is the last finished run of the scenario with the same run type; the
    ''' calibration network is Baseline's last finished CAL run, whatever the active scenario and
    ''' type, also while a later CAL run is unfinished.
    ''' </summary>
    <Theory>
    <InlineData("SIM", "sim2")>
    <InlineData("CAL", "cal1")>
    Public Sub PreviousFileAndCalibrationNetworkFollowScenarioAndRunType(ByVal runType As String, ByVal previous As String)
        Sql("ScenarioInfo", "INSERT INTO Scenarios (ScenarioName) VALUES ('Dry');" &
            "INSERT INTO ScenariosINFO (Scenario, RunType, currentFile) VALUES ('Baseline', 'CAL', '.\cal1OUTPUT.mdb'), ('Baseline', 'SIM', '.\sim2OUTPUT.mdb'), ('Dry', 'CAL', '.\dry3OUTPUT.mdb'), ('Baseline', 'CAL', NULL);")
        Dim prefs As New ALVEROPreferences(False)
        ' The MODSIM dialog reads the calibration network before the run row exists.
        Assert.Equal(ws & "\cal1.xy", prefs.GetLastCALNetwork())
        prefs.PrepareScenarioRun()
        prefs.SetScenarioRunInfoRow("RunType", runType)
        Assert.Equal(ws & "\" & previous & "OUTPUT.mdb", prefs.GetPreviousFile())
    End Sub

    ''' <summary>
    ''' The convergence check on two runs whose accretion differs by 3 in October only: the net
    ''' return flow (accretion 10 or 13 less depletion 4) changes by 3 and 0, and the depletion link,
    ''' here without a bound, runs 99999995 below its default capacity, written 9.999999E+07.
    ''' </summary>
    <Fact>
    Public Sub ConvergenceCheckComparesNetReturnFlowsOfTwoRuns()
        Dim files As New List(Of String)
        For Each acc As String In {"10", "13,10"}
            Dim net As String = ws & "\MODSIM\Net" & files.Count & ".xy"
            File.WriteAllText(net, Network.Replace("node Acc NonStorage inflow=10", "node Acc NonStorage inflow=" & acc).Replace(" hi=6", ""))
            Dim m As New Melvorix.Modsim.ModsimModel.Model()
            Melvorix.Modsim.ModsimIO.XYFileReader.Read(m, net)
            Melvorix.Modsim.ModsimModel.Modsim.RunSolver(m)
            files.Add(net.Replace(".xy", "OUTPUT.mdb"))
        Next
        ctl = New Controller()
        GetType(Controller).GetMethod("ConvrgCheck", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ctl, {files(1), files(0)})

        Assert.Equal({"3.0 0.0 1.5 99999990.0 99999990.0"}, Texts("ScenarioInfo", "SELECT MaxOfdiff || ' ' || MinOfdiff || ' ' || AvgOfdiff || ' ' || DepletionConvgMax || ' ' || DepletionConvgAvg FROM ScenariosINFO"))
    End Sub

End Class
