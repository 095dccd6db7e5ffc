' The controller, driven through its own forms on a workspace made from the shipped ScenarioInfo
' schema. Dialogs the code opens modally are answered by a forms timer.
<Collection("Workspace registry")>
Public Class ControllerJobsTests
    Implements IDisposable

    Private ReadOnly ws As String = Path.Combine(Path.GetTempPath(), "wmjobs_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly db As String = ws & "/ALVERO/ScenarioInfo.mdb"
    Private ctl As Controller

    ''' <summary>
    ''' The workspace has the MODFLOW base files and, unless withoutDB, the database with one
    ''' finished CAL run of Baseline (RunIndex 2, MaxOfdiff 0.5) and the given extra SQL.
    ''' </summary>
    Private Sub MakeWorkspace(Optional ByVal withoutDB As Boolean = False, Optional ByVal extraSql As String = "")
        Directory.CreateDirectory(ws & "/MODFLOW/BaseFiles")
        File.WriteAllText(ws & "/MODFLOW/BaseFiles/base.rch", "rch")
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("WalkerPreferences").SetValue("Workspace", ws)
        If withoutDB Then Return
        Directory.CreateDirectory(ws & "/ALVERO")
        Scalar(Schema("ScenarioInfo") &
               "INSERT INTO ScenariosINFO (Scenario, RunType, RunIndex, currentFile, MaxOfdiff) VALUES ('Baseline', 'CAL', 2, '.\out.mdb', 0.5);" &
               "INSERT INTO Baseline_WR_Transferred (WRID) VALUES ('WR-17');" & extraSql)
    End Sub

    Private Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cn As New SqliteConnection("Data Source=" & db)
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Function StartController() As Controller
        ctl = New Controller()
        ctl.Show()
        Return ctl
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If ctl IsNot Nothing Then ctl.Dispose()
        If Directory.Exists(ws) Then Directory.Delete(ws, True)
    End Sub

    <Fact>
    Public Sub StartShowsScenariosAndLastRunFromTheRegistryWorkspace()
        MakeWorkspace(extraSql:="INSERT INTO Scenarios (ScenarioName) VALUES ('Dry');")
        StartController()

        Dim combo = Find(Of ComboBox)(ctl, "ComboBoxScenarioName")
        Assert.Equal({"Baseline", "Dry"}, combo.Items.Cast(Of String)())
        Assert.Equal("Baseline", combo.Text)
        Dim runs = DirectCast(Find(Of DataGridView)(ctl, "DataGridViewConverg").DataSource, DataTable)
        Assert.Equal(0.5, CDbl(runs.Rows(0)("MaxOfdiff")))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM ScenariosINFO"))
        Assert.Contains("Type: CAL - Index (: 2)", Find(Of Label)(ctl, "LabelIterCount").Text)
    End Sub

    <Fact>
    Public Sub StartWithoutDatabaseOffersPreferencesThenReportsTheError()
        MakeWorkspace(withoutDB:=True)
        Dim prefsShown As Boolean
        WhenShown(Of ALVEROPreferences)(Sub(p)
                                            prefsShown = True
                                            p.Close()
                                        End Sub)
        StartController()

        Assert.True(prefsShown)
        Assert.NotEqual("", Find(Of RichTextBox)(ctl, "RichTextBoxMsgs").Text)
        Assert.Empty(Find(Of ComboBox)(ctl, "ComboBoxScenarioName").Items)
        Assert.False(File.Exists(db))
    End Sub

    <Fact>
    Public Sub PreferencesApplyStoresTheEditedValueRelativeToTheWorkspace()
        MakeWorkspace()
        Dim prefs As New ALVEROPreferences()
        prefs.Show()
        Dim tree = Find(Of TreeView)(prefs, "TreeViewSettings")
        tree.SelectedNode = tree.Nodes.Find("MODSIMBaseNet", True)(0)
        Find(Of TextBox)(prefs, "TextBoxEditItem").Text = ws & "\MODSIM\Walker.xy"
        Find(Of Button)(prefs, "ButtonApply").PerformClick()

        Assert.Equal(".\MODSIM\Walker.xy", Scalar("SELECT MODSIMBaseNet FROM Scenarios WHERE ScenarioName = @p0", "Baseline"))
        Assert.Equal(ws & "\MODSIM\Walker.xy", prefs.GetScenarioInfoRow("MODSIMBaseNet"))
        Assert.Equal("Base Network: .\MODSIM\Walker.xy", tree.Nodes.Find("MODSIMBaseNet", True)(0).Text)
        prefs.Dispose()
    End Sub

    <Fact>
    Public Sub NewScenarioCopiesBaseTablesAndModflowBaseFilesAndBecomesActive()
        ' The base scenario's name has a space.
        MakeWorkspace(extraSql:="INSERT INTO Scenarios (ScenarioName) VALUES ('Wet Year'); CREATE TABLE [Wet Year_WR_Transferred] (WRID TEXT);" &
                      "INSERT INTO [Wet Year_WR_Transferred] VALUES ('WR-17'); CREATE TABLE [Wet Year_SubPolys2Disable] (SubPolyID TEXT);")
        StartController()
        WhenShown(Of NewScenarioDlg)(Sub(d)
                                         d.TextBoxNewScenario.Text = "Dry"
                                         d.ComboBoxScenarios.Text = "Wet Year"
                                         d.AcceptButton.PerformClick()
                                     End Sub)
        Find(Of Button)(ctl, "ButtonNewScn").PerformClick()

        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM Scenarios WHERE ScenarioName = @p0", "Dry"))
        Assert.Equal("WR-17", Scalar("SELECT WRID FROM Dry_WR_Transferred"))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM Dry_SubPolys2Disable"))
        Assert.Equal("Dry", Scalar("SELECT ActiveScenario FROM GeneralINFO"))
        Assert.Equal("Dry", Find(Of ComboBox)(ctl, "ComboBoxScenarioName").Text)
        Assert.Equal("rch", File.ReadAllText(ws & "/MODFLOW/Dry/base.rch"))

        ' The same name again gets the code's "already exist" message, not a second insert; then the
        ' MODFLOW folder copy asks before overwriting.
        Dim told As Boolean = False
        WhenShown(Of NewScenarioDlg)(Sub(d)
                                         d.TextBoxNewScenario.Text = "Dry"
                                         d.AcceptButton.PerformClick()
                                         WhenShown(Of Form)(Sub(box)
                                                                told = True
                                                                box.Close()
                                                                WhenShown(Of Form)(Sub(overwrite) overwrite.Close())
                                                            End Sub)
                                     End Sub)
        Find(Of Button)(ctl, "ButtonNewScn").PerformClick()
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM Scenarios WHERE ScenarioName = @p0", "Dry"))
        Assert.True(told)
    End Sub

    <Fact>
    Public Sub SelectingAReadOnlyScenarioDisablesExecuteAndReset()
        MakeWorkspace(extraSql:="INSERT INTO Scenarios (ScenarioName, ReadOnly) VALUES ('Frozen', 1);")
        StartController()
        Dim combo = Find(Of ComboBox)(ctl, "ComboBoxScenarioName")
        Dim execute = Find(Of Button)(ctl, "ButtonSimulate")
        Dim reset = Find(Of Button)(ctl, "ButtonResetIter")

        combo.SelectedIndex = combo.FindStringExact("Frozen")
        Assert.Equal("Frozen", Scalar("SELECT ActiveScenario FROM GeneralINFO"))
        Assert.False(execute.Enabled)
        Assert.False(reset.Enabled)
        Assert.Contains("Frozen is Read-Only", Find(Of RichTextBox)(ctl, "RichTextBoxMsgs").Text)

        combo.SelectedIndex = combo.FindStringExact("Baseline")
        Assert.True(execute.Enabled)
        Assert.True(reset.Enabled)
    End Sub

    <Fact>
    Public Sub ResetIndexShowsTheNextIndex()
        MakeWorkspace()
        StartController()
        Find(Of Button)(ctl, "ButtonResetIter").PerformClick()
        Assert.Equal("Next Run Index: 0", Find(Of Label)(ctl, "LabelIterCount").Text)
    End Sub

    ''' <summary>
    ''' A new run continues the index of the last finished run of its type unless the index was reset.
    ''' </summary>
    <Theory>
    <InlineData(False, 3L)>
    <InlineData(True, 0L)>
    Public Sub NewRunContinuesTheLastRunIndexUnlessReset(ByVal reset As Boolean, ByVal expected As Long)
        MakeWorkspace()
        Dim prefs As New ALVEROPreferences()
        prefs.resetRunIndex = reset
        prefs.PrepareScenarioRun()
        prefs.SetScenarioRunInfoRow("RunType", "CAL")

        Assert.Equal(ws & "\out.mdb", prefs.GetPreviousFile())
        Assert.Equal(expected, Scalar("SELECT RunIndex FROM ScenariosINFO WHERE RunID = @p0", prefs.runID))
        prefs.Dispose()
    End Sub

    <Fact>
    Public Sub AboutShowsTheAboutBoxUntilItCloses()
        MakeWorkspace()
        StartController()
        Dim seen As New List(Of String)
        Dim watcher As New Threading.Thread(Sub()
                                                Threading.Thread.Sleep(1000)
                                                For Each f As Form In Application.OpenForms
                                                    seen.Add(f.Text)
                                                Next
                                            End Sub)
        watcher.Start()
        DirectCast(Find(Of MenuStrip)(ctl, "MenuStrip2").Items("AboutToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        watcher.Join()

        Assert.Contains(seen, Function(t) t.StartsWith("About Walker Basin ALVERO"))
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is SplashScreenAbout)
    End Sub

End Class
