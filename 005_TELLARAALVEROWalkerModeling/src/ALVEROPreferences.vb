Imports Microsoft.Win32.Registry
Imports Microsoft.Win32.RegistryKey
Imports System.IO
Imports Melvorix.GEODSS.ANNGeoInputs

Public Class ALVEROPreferences
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' setting keys
    Dim rk As Microsoft.Win32.RegistryKey

    Public m_ScnDB As String
    Public m_WorkSpace As String
    Public m_ScnName As String
    Public m_MODSIMCALIBNet As String
    Public m_MODSIMBaseNet As String
    ''' <summary>
    ''' When True, GetActiveMODSIMFile appends runID to the network file name. It is reloaded from
    ''' GeneralINFO.UseRunID on each workspace change.
    ''' </summary>
    Private m_UseRunID As Boolean = True

    Public Event msgOut(ByVal msg As String)
    ''' <summary>
    ''' Chooses which registry value holds the workspace, WorkspaceDataE or Workspace, so the two
    ''' modes remember separate folders.
    ''' </summary>
    Dim DExplorerOn As Boolean

    Public MODSIMWorkSpace As String
    Public MODFLOWWorkSpace As String
    Public WBWorkSpace As String

    ''' <summary>
    ''' RunID of the ScenariosINFO row this dialog points at. CheckPrevFinishedRun,
    ''' PrepareScenarioRun, NewDBRunInfo and GetFileNameForScenario set it, and it is used in the
    ''' WHERE clause of run-row updates.
    ''' </summary>
    Public runID As Integer
    ''' <summary>
    ''' RunID of the latest unfinished run found by CheckPrevUnfinishedRun. It is copied into runID
    ''' only when PrepareScenarioRun reuses that run.
    ''' </summary>
    Private preRunID As Integer
    ''' <summary>
    ''' Set only by PrepareScenarioRun. Until then UpdateDBRunInfo does nothing and
    ''' GetActiveMODSIMFile adds no RunType suffix.
    ''' </summary>
    Public runReady As Boolean = False

    ''' <summary>
    ''' Cached rows: the current run in ScenariosINFO, the active scenario in Scenarios, and the
    ''' first GeneralINFO row. The getters read from these, so they reflect the database only as of
    ''' the last reload or setter call.
    ''' </summary>
    Private ScenarioRunInfoRow As DataRow
    Private ScenarioInfoRow As DataRow
    Private GeneralInfoRow As DataRow

    Private m_RunType As String

    ''' <summary>
    ''' Scenario names keyed by themselves and filled by GetScenarioData. CreateScenarioinDB checks
    ''' it so it does not insert a name twice.
    ''' </summary>
    Public scenariosList As Collection

    Private scenarioChangedWR As Boolean = False

    Private m_GeneralInfoTbl As DataTable
    ''' <summary>
    ''' When True, GetPreviousFile keeps the current RunIndex instead of setting it to the previous
    ''' run's index plus one.
    ''' </summary>
    Public resetRunIndex As Boolean = False
    ''' <summary>
    ''' Filled by GetListofScenariosComparison and read by GetFileNameForScenario, so it must be
    ''' loaded first.
    ''' </summary>
    Public m_ScenCompTbl As DataTable

    ''' <summary>
    ''' Loads the remembered workspace from the registry. The folder dialog opens if that path is
    ''' empty or no longer exists. Only a still-empty path stops loading here: a cancelled dialog
    ''' keeps the old text and the load goes on.
    ''' </summary>
    Public Sub New(Optional ByVal DExplorer As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("WalkerPreferences")

        DExplorerOn = DExplorer
        ' Set default values.
        If DExplorer Then
            TextBoxScnWorkspace.Text = CType(rk.GetValue("WorkspaceDataE"), String)
        Else
            TextBoxScnWorkspace.Text = CType(rk.GetValue("Workspace"), String)
        End If
        rk.Close()

        If TextBoxScnWorkspace.Text = "" Or Not Directory.Exists(TextBoxScnWorkspace.Text) Then
            ' Calling the handler directly shows the folder dialog. When the dialog is accepted,
            ' the handler already runs WorkSpaceChanged, so the rebuild below runs a second time.
            ButtonWSpaceBrowse_Click(Nothing, Nothing)
            If TextBoxScnWorkspace.Text = "" Then
                Exit Sub
            End If
        End If
        WorkSpaceChanged()

    End Sub

    ' Exit and save settings
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        ' Setting DialogResult before Close lets a ShowDialog caller see OK. Nothing is saved
        ' here, because settings are written as each change is applied.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ButtonWSpaceBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonWSpaceBrowse.Click
        Dim fileBrowser As New System.Windows.Forms.FolderBrowserDialog

        fileBrowser.Description = "Browse for Walker Files Folder"

        If fileBrowser.ShowDialog() = DialogResult.OK Then
            TextBoxScnWorkspace.Text = fileBrowser.SelectedPath
            WorkSpaceChanged()
        End If

    End Sub

    ''' <summary>
    ''' Despite its name this handles LostFocus, so a typed path is applied once when focus leaves
    ''' the box rather than on each keystroke.
    ''' </summary>
    Private Sub TextBoxScnWorkspace_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxScnWorkspace.LostFocus
        WorkSpaceChanged()
    End Sub

    ''' <summary>
    ''' This rebuilds the whole settings tree from the database and saves the workspace to the
    ''' registry. It creates the MODSIM and ALVERO scenario folders and selects a run. Errors are
    ''' raised through msgOut, not thrown.
    ''' </summary>
    Private Sub WorkSpaceChanged()
        Try
            ' Clearing first means every node is rebuilt from fresh data. The selection is lost as
            ' a result, which is why AfterSelect is called by hand at the end.
            TreeViewSettings.Nodes.Clear()
            TreeViewSettings.Nodes.Add("General", "General")
            rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("WalkerPreferences")
            If DExplorerOn Then
                rk.SetValue("WorkspaceDataE", TextBoxScnWorkspace.Text)
            Else
                rk.SetValue("Workspace", TextBoxScnWorkspace.Text)
            End If
            rk.Close()
            m_WorkSpace = TextBoxScnWorkspace.Text
            ' The database always lives under the workspace, so C:\W gives
            ' C:\W\ALVERO\ScenarioInfo.mdb.
            m_ScnDB = TextBoxScnWorkspace.Text & "\ALVERO\ScenarioInfo.mdb"
            TreeViewSettings.Nodes("General").Nodes.Add("Scenario Info DB: " & ".\ALVERO\ScenarioInfo.mdb")
            ' Must run before GeneralInfoRow is read, because it replaces that row with the first
            ' GeneralINFO row and adds its columns as General nodes.
            GetGeneralData()
            ' m_ScnName has to be set before GetScenarioData, which selects the Scenarios row by
            ' this name, and before the folder paths below are built from it.
            m_ScnName = CType(GeneralInfoRow("ActiveScenario"), String)
            LabelScn.Text = " Scenario: " & m_ScnName
            m_UseRunID = CType(GeneralInfoRow("UseRunID"), Boolean)
            TreeViewSettings.Nodes.Add("MODSIM", "MODSIM")
            GetScenarioData()
            If Not IsDBNull(ScenarioInfoRow("MODSIMBaseNet")) Then
                m_MODSIMBaseNet = CType(ScenarioInfoRow("MODSIMBaseNet"), String)
            Else
                m_MODSIMBaseNet = ""
            End If
            ' Replacing the workspace prefix with . shortens the label, so C:\W\MODSIM\base.xy
            ' shows as .\MODSIM\base.xy.
            TreeViewSettings.Nodes("MODSIM").Nodes.Add("MODSIMBaseNet", "Base Network: " & m_MODSIMBaseNet.Replace(m_WorkSpace, "."))
            ' The TreeInfo tag is what makes a node editable. Untagged nodes, such as the
            ' workspace labels, stay read-only in AfterSelect.
            TreeViewSettings.Nodes.Find("MODSIMBaseNet", True)(0).Tag = New TreeInfo(TreeInfo.DBtable.Scenarios, "MODSIMBaseNet")

            If Not IsDBNull(ScenarioInfoRow("MODSIMCALIBNet")) Then
                m_MODSIMCALIBNet = CType(ScenarioInfoRow("MODSIMCALIBNet"), String)
            Else
                m_MODSIMCALIBNet = ""
            End If
            TreeViewSettings.Nodes("MODSIM").Nodes.Add("MODSIMCALIBNet", "Calibration Network: " & m_MODSIMCALIBNet.Replace(m_WorkSpace, "."))
            TreeViewSettings.Nodes.Find("MODSIMCALIBNet", True)(0).Tag = New TreeInfo(TreeInfo.DBtable.Scenarios, "MODSIMCALIBNet")

            TreeViewSettings.Nodes.Add("MODFLOW", "MODFLOW")
            TreeViewSettings.Nodes.Add("WB", "WATER BALANCE")

            ' Create the MODSIM directories in the workspace if they do not already exist. 
            If Not Directory.Exists(m_WorkSpace & "\MODSIM\" & m_ScnName) Then System.IO.Directory.CreateDirectory(m_WorkSpace & "\MODSIM\" & m_ScnName)

            MODSIMWorkSpace = m_WorkSpace & "\MODSIM\" & m_ScnName
            TreeViewSettings.Nodes("MODSIM").Nodes.Add("WorkSpace: " & MODSIMWorkSpace.Replace(m_WorkSpace, "."))

            ' Unlike the MODSIM and ALVERO folders, the MODFLOW folder is only named here, not
            ' created.
            MODFLOWWorkSpace = m_WorkSpace & "\MODFLOW\" & m_ScnName
            TreeViewSettings.Nodes("MODFLOW").Nodes.Add("WorkSpace: " & MODFLOWWorkSpace.Replace(m_WorkSpace, "."))

            ' Create the WB director in the workpsace if it doesn't exist already
            If Not Directory.Exists(m_WorkSpace & "\ALVERO\" & m_ScnName) Then System.IO.Directory.CreateDirectory(m_WorkSpace & "\ALVERO\" & m_ScnName)

            WBWorkSpace = m_WorkSpace & "\ALVERO\" & m_ScnName
            TreeViewSettings.Nodes("WB").Nodes.Add("WorkSpace: " & WBWorkSpace.Replace(m_WorkSpace, "."))

            ' Points runID at the latest finished run of this scenario. If there is none, it
            ' prepares a run, which may insert a new ScenariosINFO row.
            CheckPrevFinishedRun() 'prepare for a new run or the previous run
            ' Called with Nothing to reset the edit box and buttons, since the rebuilt tree has no
            ' selection.
            TreeViewSettings_AfterSelect(Nothing, Nothing)

        Catch ex As Exception
            ' A failure, such as a missing database or column, is only reported through msgOut.
            ' The tree and fields keep whatever was filled before the error.
            RaiseEvent msgOut(ex.ToString)
            RaiseEvent msgOut(ex.StackTrace)
        End Try
    End Sub

    ' Doubles single quotes so a text value can be placed inside an SQL string literal
    Private Shared Function QuoteSql(ByVal text As String) As String
        ' Example: O'Neil becomes O''Neil, which Access reads back as O'Neil inside '...'.
        If text Is Nothing Then Return Nothing
        Return text.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reuses the latest unfinished run of the active scenario if there is one, so repeated
    ''' preparations without finishing add no rows; otherwise a new run row is inserted. Both
    ''' branches also set ScenarioRunInfoRow.
    ''' </summary>
    Public Sub PrepareScenarioRun()
        ' check if there is a previous existing run
        If CheckPrevUnfinishedRun() Then
            runID = preRunID
        Else
            NewDBRunInfo()
        End If
        runReady = True
    End Sub

    ''' <summary>
    ''' This inserts a run row and finds it again by scenario name and the same Now text, written
    ''' yyyy-MM-dd HH:mm:ss in any culture, used as an Access date literal. runID is set from that
    ''' row. The Integer return value is never assigned, so it stays 0, and PrepareScenarioRun
    ''' ignores it.
    ''' </summary>
    Private Function NewDBRunInfo() As Integer
        Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
        Dim SQL As String
        Dim RunDate As String

        'Insert the current scenario name and the run started Time to the DB.
        SQL = " INSERT INTO ScenariosINFO (Scenario,RunDate) VALUES ("
        SQL &= "'" & QuoteSql(m_ScnName) & "'"
        ' Seconds are the finest part kept, so two runs of the same scenario inserted within one
        ' second both match the lookup below.
        RunDate = Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        SQL &= ", #" & RunDate & "#);"
        DBUtils.ExecuteQuery(SQL, False)

        'Update the ScenarioRunInfoRow to new row in the table
        SQL = "SELECT ScenariosINFO.* FROM ScenariosINFO"
        SQL &= " WHERE([Scenario] = '" & QuoteSql(m_ScnName) & "'"
        SQL &= " AND [RunDate] LIKE #" & RunDate & "#)"

        Dim Table As DataTable = DBUtils.GetTableFromDB(SQL, "ScenarioInfo", False)
        If Table.Rows.Count > 0 Then
            ScenarioRunInfoRow = Table.Rows(0)
        Else : ScenarioRunInfoRow = Nothing
        End If

        ' runID comes from running the same lookup again through GetSingleRowValueFromDB, not from
        ' ScenarioRunInfoRow.
        runID = DBUtils.GetSingleRowValueFromDB(SQL, "RunID")

    End Function

    ''' <summary>
    ''' Reloads the cached run row by scenario and runID to pick up changes made in the database
    ''' since it was cached.
    ''' </summary>
    Public Sub UpdateDBRunInfo()
        If runReady Then
            Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
            Dim SQL As String
            SQL = "SELECT ScenariosINFO.* FROM ScenariosINFO"
            SQL &= " WHERE([Scenario] = '" & QuoteSql(m_ScnName) & "'"
            SQL &= " AND [RunID] = " & runID & ")"
            Dim Table As DataTable = DBUtils.GetTableFromDB(SQL, "ScenarioInfo", False)
            If Table.Rows.Count > 0 Then
                ScenarioRunInfoRow = Table.Rows(0)
            Else : ScenarioRunInfoRow = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' The getters expand stored relative paths through ChecksWorkSpace and return "" for DBNull.
    ''' Each one throws if its cached row is Nothing.
    ''' </summary>
    Public Function GetScenarioInfoRow(ByVal ColumName As String) As Object
        Return ChecksWorkSpace(ScenarioInfoRow(ColumName))
    End Function

    ''' <summary>
    ''' Each setter writes to the database first and then stores the returned text in the cached
    ''' row. The row therefore holds the same relative form as the database, e.g. .\MODSIM\base.xy.
    ''' </summary>
    Public Sub SetScenarioInfoRow(ByVal ColumName As String, ByVal value As Object)
        ScenarioInfoRow(ColumName) = SetScenarioInfo("Scenarios", ColumName, value)
    End Sub

    Public Function GetScenarioRunInfoRow(ByVal ColumName As String) As Object
        Return ChecksWorkSpace(ScenarioRunInfoRow(ColumName))
    End Function

    Public Sub SetScenarioRunInfoRow(ByVal ColumName As String, ByVal value As Object)
        ScenarioRunInfoRow(ColumName) = SetScenarioInfo("ScenariosINFO", ColumName, value)
    End Sub

    Public Function GetGeneralInfoRow(ByVal ColumName As String) As Object
        Return ChecksWorkSpace(GeneralInfoRow(ColumName))
    End Function

    Public Sub SetGeneralInfoRow(ByVal ColumName As String, ByVal value As Object)
        GeneralInfoRow(ColumName) = SetScenarioInfo("GeneralINFO", ColumName, value)
    End Sub

    ''' <summary>
    ''' Builds one UPDATE for the named table. GeneralINFO gets no WHERE, so every row of that table
    ''' is set. Scenarios is limited to the active scenario and ScenariosINFO to the current runID.
    ''' </summary>
    Private Function SetScenarioInfo(ByVal TableName As String, ByVal ColumName As String, ByVal value As Object) As String
        Try
            Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
            Dim SQL As String
            SQL = "UPDATE " & TableName & " SET [" & ColumName & "] = "
            Dim ValueStr As String

            If value.GetType.ToString = "System.String" Then
                ValueStr = CType(value, String)
                ' Strings under the workspace are stored relative. With workspace C:\W, the value
                ' C:\W\MODSIM\base.xy becomes .\MODSIM\base.xy, giving SET [MODSIMBaseNet] =
                ' '.\MODSIM\base.xy'.
                If ValueStr.Contains(m_WorkSpace) Then ValueStr = ValueStr.Replace(m_WorkSpace, ".")
                SQL = SQL & " '" & QuoteSql(ValueStr) & "'"
                value = ValueStr
            Else
                ' Other values are appended as their text, so RunIndex 4 gives SET [RunIndex] =
                ' 4.
                SQL += " " & value & ""
            End If

            Select Case TableName
                Case "GeneralINFO"
                Case "Scenarios"
                    SQL &= " WHERE ([ScenarioName] = " & "'" & QuoteSql(m_ScnName) & "'" & ");"
                Case "ScenariosINFO"
                    SQL &= " WHERE ([RunID] = " & runID & ");"
            End Select

            DBUtils.ExecuteQuery(SQL, False)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error setting Scenario info in: " & TableName)
        End Try
        ' The value is returned even when the update failed, so the caller's cached row is still
        ' assigned it.
        Return CType(value, String)
    End Function

    ''' <summary>
    ''' This reverses the relative storage, so .\ALVERO\a.mdb with workspace C:\W gives C:\W\ALVERO\a.mdb.
    ''' Replace removes every .\ in the text, not only the leading one. DBNull becomes "". A value
    ''' of Nothing throws on GetType.
    ''' </summary>
    Private Function ChecksWorkSpace(ByVal value As Object) As String
        Dim ValueStr As String
        If value.GetType.ToString = "System.String" Then
            ValueStr = value
            If ValueStr.StartsWith(".\") Then ValueStr = m_WorkSpace & "\" & ValueStr.Replace(".\", "")
            Return ValueStr
        Else
            If IsDBNull(value) Then Return ""
            ' Non-string values are converted to String by the return type, so an Integer 4 gives
            ' "4" and a Boolean gives "True" or "False".
            Return value
        End If
    End Function

    Private Sub GetScenarioData()
        Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
        ' Every scenario name goes into scenariosList. Collection keys must be unique, so a
        ' repeated ScenarioName throws here.
        Dim Table As DataTable = DBUtils.GetTableFromDB("SELECT * FROM Scenarios;", "Scenarios", False)
        scenariosList = New Collection

        For Each row As DataRow In Table.Rows
            scenariosList.Add(row("ScenarioName"), row("ScenarioName"))
        Next

        Table = DBUtils.GetTableFromDB("SELECT * FROM Scenarios WHERE ([ScenarioName] = " & "'" & QuoteSql(m_ScnName) & "'" & ");", "ScenarioInfo", False)
        ' If the active scenario has no row, ScenarioInfoRow becomes Nothing. The next read of it
        ' in WorkSpaceChanged then throws, and the error is reported through msgOut.
        If Table.Rows.Count > 0 Then
            ScenarioInfoRow = Table.Rows(0)
        Else : ScenarioInfoRow = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Needs scenariosList from an earlier WorkSpaceChanged. Only ScenarioName is inserted; no
    ''' other column of the new row is given a value here.
    ''' </summary>
    Public Sub CreateScenarioinDB(ByVal NewScnName As String, ByVal baseScenario As String)
        If Not scenariosList.Contains(NewScnName) Then
            Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
            ' Create Scenario in the database
            DBUtils.ExecuteQuery("INSERT INTO Scenarios ( ScenarioName ) " & _
                                 "SELECT '" & QuoteSql(NewScnName) & "' " & _
                                       "AS BaseScn;", False)

            ' check for related tables. if not there create with base scenario
            Dim TableName As String
            Dim Table As DataTable

            ' Per-scenario tables are copies of the base scenario's. For NewScnName Dry and
            ' baseScenario Baseline, Dry_WR_Transferred is filled from Baseline_WR_Transferred.
            ' The table is loaded under the new name, then passed to CreateTableInDB and
            ' InsertValuesInDBTable.
            TableName = NewScnName & "_WR_Transferred"
            If Not DBUtils.TableExist(TableName) Then
                Table = DBUtils.GetTableFromDB("SELECT * FROM [" & baseScenario & "_WR_Transferred]", TableName, False)
                DBUtils.CreateTableInDB(Table)
                DBUtils.InsertValuesInDBTable(Table)
            End If

            TableName = NewScnName & "_SubPolys2Disable"
            If Not DBUtils.TableExist(TableName) Then
                Table = DBUtils.GetTableFromDB("SELECT * FROM [" & baseScenario & "_SubPolys2Disable]", TableName, False)
                DBUtils.CreateTableInDB(Table)
                DBUtils.InsertValuesInDBTable(Table)
            End If
        Else
            MessageBox.Show("Scenario " & NewScnName & " already exist. Loading previous scenario settings")
        End If
        ' Runs for both new and existing names, so the dialog always ends with NewScnName active.
        ChangeSelectedScenario(NewScnName)

    End Sub

    ''' <summary>
    ''' Stored as the text True or False. GetScenarioChangedWR converts it back, and a missing value
    ''' reads as False.
    ''' </summary>
    Public Sub SetScenarioChangedWR(ByVal value As Boolean)
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("WalkerPreferences")
        scenarioChangedWR = value
        rk.SetValue("WRScenProcessed", scenarioChangedWR.ToString)
        rk.Close()
    End Sub

    Public Function GetScenarioChangedWR() As Boolean
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("WalkerPreferences")
        scenarioChangedWR = CType(rk.GetValue("WRScenProcessed"), Boolean)
        rk.Close()
        Return scenarioChangedWR
    End Function

    ''' <summary>
    ''' ActiveScenario is written to GeneralINFO first because WorkSpaceChanged reads the active
    ''' name back from there, not from the argument.
    ''' </summary>
    Public Sub ChangeSelectedScenario(ByVal NewScnName As String)

        SetGeneralInfoRow("ActiveScenario", NewScnName)
        SetScenarioChangedWR(True)
        WorkSpaceChanged()
    End Sub

    Private Sub GetGeneralData()
        Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
        m_GeneralInfoTbl = DBUtils.GetTableFromDB("SELECT * FROM GeneralINFO;", "GeneralInfo", False)
        If m_GeneralInfoTbl.Rows.Count > 0 Then
            GeneralInfoRow = m_GeneralInfoTbl.Rows(0)
        Else : GeneralInfoRow = m_GeneralInfoTbl.NewRow
        End If

        For Each column As DataColumn In m_GeneralInfoTbl.Columns
            ' Every column except ID becomes a General node keyed by its column name. Find uses
            ' that key to attach the tag that makes the node editable.
            If column.ColumnName <> "ID" Then
                TreeViewSettings.Nodes("General").Nodes.Add(column.ColumnName, column.ColumnName & ": " & GeneralInfoRow(column.ColumnName))
                TreeViewSettings.Nodes.Find(column.ColumnName, True)(0).Tag = New TreeInfo(TreeInfo.DBtable.GeneralINFO, column.ColumnName)
            End If
        Next

    End Sub

    Private Sub TreeViewSettings_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewSettings.AfterSelect
        ' enable or disable edit field
        TextBoxEditItem.Enabled = False
        ButtonBrowse.Enabled = False
        ButtonApply.Enabled = False
        TextBoxEditItem.Text = ""
        If Not TreeViewSettings.SelectedNode Is Nothing Then
            If Not TreeViewSettings.SelectedNode.Tag Is Nothing Then
                TextBoxEditItem.Enabled = True
                ButtonBrowse.Enabled = True
                ButtonApply.Enabled = True
                TextBoxEditItem.Text = GetEditSettingParameter(TreeViewSettings.SelectedNode)

            End If
        End If
    End Sub

    Private Function GetEditSettingParameter(ByVal treeNode As TreeNode) As String
        ' Tag is read late-bound, and its m_tableName picks which cached row to read. Any other
        ' table name yields an empty string.
        Select Case treeNode.Tag.m_tableName
            Case "GeneralINFO"
                Return ChecksWorkSpace(GetGeneralInfoRow(treeNode.Tag.m_columnName))
            Case "Scenarios"
                Return ChecksWorkSpace(GetScenarioInfoRow(treeNode.Tag.m_columnName))
            Case "ScenariosINFO"
                Return ChecksWorkSpace(GetScenarioRunInfoRow(treeNode.Tag.m_columnName))
        End Select
        Return ""
    End Function

    Private Sub ButtonApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonApply.Click
        SetEditSettingParameter(TreeViewSettings.SelectedNode)
    End Sub

    Private Sub SetEditSettingParameter(ByVal treeNode As TreeNode)

        ' The text box text is always passed as a String, so SetScenarioInfo quotes it even for
        ' numeric or Boolean columns.
        Select Case treeNode.Tag.m_tableName
            Case "GeneralINFO"
                SetGeneralInfoRow(treeNode.Tag.m_columnName, TextBoxEditItem.Text)
            Case "Scenarios"
                SetScenarioInfoRow(treeNode.Tag.m_columnName, TextBoxEditItem.Text)
            Case "ScenariosINFO"
                SetScenarioRunInfoRow(treeNode.Tag.m_columnName, TextBoxEditItem.Text)
        End Select

        ' Rebuilding reloads everything from the database so the node label shows the stored
        ' value. The selection is cleared as a result.
        WorkSpaceChanged()
    End Sub

    Public Function GetActiveMODSIMFile() As String

        If Not IsDBNull(ScenarioInfoRow("MODSIMBaseNet")) Then
            ' Take MODSIMBaseNet .\MODSIM\Base.xy, scenario Dry, runID 7, m_UseRunID True and a
            ' prepared CAL run. The result is MODSIMWorkSpace\Base_Dry7_CAL.xy. Only the base file
            ' name is used, not its folder.
            Dim NetworkFile As String = MODSIMWorkSpace & "\" & Path.GetFileNameWithoutExtension(CType(ScenarioInfoRow("MODSIMBaseNet"), String)) & "_" & m_ScnName

            If m_UseRunID Then NetworkFile &= runID.ToString
            If runReady Then NetworkFile += "_" & ScenarioRunInfoRow("RunType")
            NetworkFile &= ".xy"

            Return NetworkFile
        Else
            Return ""
        End If
    End Function

    Public Function GetPreviousFile() As String
        ' Get file (xy OUTPUT.mdb) in Output table of ScenarioInfo.mdb whose runID <> runID 
        ' and Scenario= current scen AND RunType = current runtype order by runID desc

        Dim SQL As String
        SQL = "SELECT ScenariosINFO.currentFile, ScenariosINFO.RunID, ScenariosINFO.Scenario, ScenariosINFO.RunType, ScenariosINFO.RunIndex"

        SQL &= " FROM(ScenariosINFO)"
        ' Needs a cached current run row, since its RunType is part of the filter.
        SQL += " WHERE (((ScenariosINFO.currentFile) Is Not Null) AND ((ScenariosINFO.Scenario)='" & QuoteSql(m_ScnName) & "') AND ((ScenariosINFO.RunType)='" & QuoteSql(CStr(GetScenarioRunInfoRow("RunType"))) & "')"
        SQL &= " AND ((ScenariosINFO.RunID) <> " & runID & ")"
        SQL &= ")"

        SQL &= " ORDER BY ScenariosINFO.RunID DESC;" ' Get the last run

        ' Get previous File
        Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
        Dim Table As DataTable = DBUtils.GetTableFromDB(SQL, "PreviuosFile", False)

        If Table.Rows.Count > 0 Then
            ' The current run's RunIndex is set from the previous run: 0 when that run has none,
            ' otherwise its index plus one, so 3 gives 4. With resetRunIndex the current value is
            ' kept.
            If IsDBNull(Table.Rows(0)("RunIndex")) Then
                SetScenarioRunInfoRow("RunIndex", 0)
            ElseIf Not resetRunIndex Then
                SetScenarioRunInfoRow("RunIndex", Table.Rows(0)("RunIndex") + 1)
            End If

            Return ChecksWorkSpace(Table.Rows(0)("currentFile"))
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A Null currentFile marks a run that never recorded an output file. The highest RunID of the
    ''' active scenario is taken.
    ''' </summary>
    Private Function CheckPrevUnfinishedRun() As Boolean
        Dim SQL As String
        SQL = "SELECT *"
        SQL &= " FROM(ScenariosINFO)"
        SQL &= " WHERE (((ScenariosINFO.currentFile) Is Null) AND ((ScenariosINFO.Scenario)='" & QuoteSql(m_ScnName) & "'))"
        SQL &= " ORDER BY ScenariosINFO.RunID DESC;" ' Get the last run

        Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
        Dim Table As DataTable = DBUtils.GetTableFromDB(SQL, "UnusedRuns", False)

        If Table.Rows.Count > 0 Then
            ' Retrieve the RunID for the previous run
            preRunID = Table.Rows(0)("RunID")
            ScenarioRunInfoRow = Table.Rows(0)
            Return True
        Else
            ScenarioRunInfoRow = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' A hit sets runID directly and leaves runReady as it was. With no finished run, control falls
    ''' through to PrepareScenarioRun.
    ''' </summary>
    Private Function CheckPrevFinishedRun() As Boolean
        Dim SQL As String
        SQL = "SELECT *"
        SQL &= " FROM(ScenariosINFO)"
        SQL &= " WHERE (((ScenariosINFO.currentFile) Is Not Null) AND ((ScenariosINFO.Scenario)='" & QuoteSql(m_ScnName) & "'))"
        SQL &= " ORDER BY ScenariosINFO.RunID DESC;" ' Get the last run

        Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
        Dim Table As DataTable = DBUtils.GetTableFromDB(SQL, "UnusedRuns", False)

        If Table.Rows.Count > 0 Then
            ' Retrieve the RunID for the previous run
            runID = Table.Rows(0)("RunID")
            ScenarioRunInfoRow = Table.Rows(0)
            Return True
        Else
            PrepareScenarioRun()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Scenario Baseline and RunType CAL are fixed here, and only a finished run (currentFile set)
    ''' counts. The network name is the output name with OUTPUT.mdb replaced, so
    ''' Net_Baseline3_CALOUTPUT.mdb gives Net_Baseline3_CAL.xy.
    ''' </summary>
    Public Function GetLastCALNetwork() As String
        ' Get the xy network of the latest Baseline run whose RunType is "CAL"

        Dim SQL As String = ""
        SQL = "SELECT ScenariosINFO.Scenario, ScenariosINFO.RunType, ScenariosINFO.RunID, ScenariosINFO.currentFile"
        SQL &= " FROM ScenariosINFO"
        SQL &= " WHERE (((ScenariosINFO.currentFile) Is Not Null) AND ((ScenariosINFO.Scenario)='Baseline') AND ((ScenariosINFO.RunType)='CAL'))"
        SQL &= " ORDER BY ScenariosINFO.RunID DESC;" ' Get the last run

        ' Get previous File
        Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
        Dim Table As DataTable = DBUtils.GetTableFromDB(SQL, "CALRuns", False)

        If Table.Rows.Count > 0 Then
            Dim str As String = CType(Table.Rows(0)("currentFile"), String)
            Return ChecksWorkSpace(str.Replace("OUTPUT.mdb", ".xy"))
        End If

        Return ""
    End Function

    Private Sub ButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowse.Click
        Dim FileBrowser As New System.Windows.Forms.OpenFileDialog
        FileBrowser.Title = "Browse for  File"
        FileBrowser.Filter = "All files (*.*)|*.*"
        FileBrowser.FilterIndex = 1
        FileBrowser.RestoreDirectory = True
        FileBrowser.AutoUpgradeEnabled = False
        If FileBrowser.ShowDialog() = DialogResult.OK Then
            ' The full path is shown as chosen. SetScenarioInfo turns a workspace prefix into .\
            ' only when Apply is pressed.
            TextBoxEditItem.Text = FileBrowser.FileName
        End If
    End Sub

    Public Sub GetListofScenariosComparison()
        ' Get Last run for Each scenario

        Dim SQL As String
        ' last run for each scenario
        SQL = "SELECT [ScenariosOutput_0].[ScenarioName] & ' - ' & [ScenariosOutput_0].[RunType] AS ScenarioName, ScenariosINFO.currentFile AS FileName, ScenariosINFO.RunID as FileRunID"
        ' The inner query takes, for each scenario and run type, the highest RunID with a
        ' non-empty currentFile. The outer join then fetches that run's file, giving rows like
        ' Baseline - CAL with FileName and FileRunID.
        SQL &= " FROM (SELECT Scenarios.ScenarioName, ScenariosINFO.RunType, Max(ScenariosINFO.RunID) AS LastRunID"
        ' find all scenarios that were run and produced xy results
        SQL &= " FROM Scenarios INNER JOIN ScenariosINFO ON Scenarios.ScenarioName = ScenariosINFO.Scenario"
        SQL &= " WHERE(((ScenariosINFO.currentFile) Is Not Null) AND (ScenariosINFO.currentFile <> ''))"
        SQL &= " GROUP BY Scenarios.ScenarioName, ScenariosINFO.RunType"
        ' Groups with a Null RunType are dropped, so every ScenarioName label has a run type part.
        SQL &= " HAVING(((ScenariosINFO.RunType) Is Not Null))"
        SQL &= " )  AS ScenariosOutput_0 INNER JOIN ScenariosINFO ON ScenariosOutput_0.LastRunID = ScenariosINFO.RunID"
        SQL &= " WHERE ((ScenariosINFO.currentFile is not Null));"

        ' get file for scenario
        Dim DBUtils As MyDBUtils = New MyDBUtils(m_ScnDB, False)
        m_ScenCompTbl = DBUtils.GetTableFromDB(SQL, "Scenarios", False)
    End Sub

    ''' <summary>
    ''' m_scenName must use the "Scenario - RunType" form. A positive m_RunID replaces the last
    ''' occurrence of the stored RunID text in the file name, so with FileRunID 12, Dry12_CAL
    ''' becomes Dry9_CAL for 9. runID is also changed.
    ''' </summary>
    Public Function GetFileNameForScenario(ByVal m_scenName As String, Optional ByVal m_RunID As Integer = 0) As String

        ' find the name of the xy out put file
        Dim FilteredScenarios() As DataRow = m_ScenCompTbl.Select("[ScenarioName] = '" & QuoteSql(m_scenName) & "'")

        ' With no matching row the result is "" and runID is left unchanged.
        If FilteredScenarios.Count > 0 Then
            Dim m_filename As String = CType(FilteredScenarios(0)("FileName"), String)
            If m_RunID > 0 Then
                Dim at As Integer = m_filename.LastIndexOf(CType(FilteredScenarios(0)("FileRunID"), String))
                If at >= 0 Then m_filename = m_filename.Remove(at, CType(FilteredScenarios(0)("FileRunID"), String).Length).Insert(at, m_RunID)
                runID = m_RunID
            Else : runID = FilteredScenarios(0)("FileRunID")
            End If
            Return ChecksWorkSpace(m_filename)
        Else : Return ""
        End If

    End Function

End Class
