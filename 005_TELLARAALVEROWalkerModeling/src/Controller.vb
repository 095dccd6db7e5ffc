' Drives an iterative model run from a Windows form. ButtonSimulate_Click first takes the user
' through four setup dialogs in a fixed order. It then starts SimulateIteration on a worker
' thread, which copies the base network, runs the checked steps of TreeViewIterSteps in tree order
' through those dialog objects, and repeats while the convergence value stays above the threshold.
' Every UI update from the worker goes through Invoke wrappers, and a ten-second UI timer shows
' elapsed time and re-enables controls once simulationInProgress is cleared. ConvrgCheck compares
' current and previous output databases through saved Access queries and stores the measures in
' ScenariosINFO; ScenarioAnalysis builds comparison queries and tables against a calibration run.
Imports System.ComponentModel
Imports Melvorix.GEODSS.ANNGeoInputs
Imports System.IO
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Security.Permissions
Imports System.Data.OleDb
Imports ADOX
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32
Imports System.Environment

Public Class Controller
    ''' <summary>
    ''' Worker thread that runs SimulateIteration; kept in a field so FormClosing can abort it.
    ''' </summary>
    Dim thrMyThread As Threading.Thread
    ''' <summary>
    ''' Times the whole simulation from the button press; Timer_Tick reads it every ten seconds for
    ''' the status bar.
    ''' </summary>
    Dim stpWtchTot2 As New Stopwatch
    ''' <summary>
    ''' A Forms timer raises Tick on the UI thread, so Timer_Tick can touch controls directly
    ''' without Invoke.
    ''' </summary>
    WithEvents processTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Set True on the UI thread when the worker starts and False by the worker at its end;
    ''' Timer_Tick polls it to re-enable the controls and restore the screen saver.
    ''' </summary>
    Dim simulationInProgress As Boolean = False
    ''' <summary>
    ''' Latest MaxOfDiff of the current run, or 9999 when none is recorded; written by
    ''' UpdateConvergenceTable and compared with TextBoxConverg after each convergence check.
    ''' </summary>
    Dim convergCriteria As Single

    ''' <summary>
    ''' Dialogs built in iteration mode by ButtonSimulate_Click; their settings and last
    ''' DialogResult are read again by SimulateIteration on every pass.
    ''' </summary>
    Private WithEvents m_msgui As ModelingMain
    Private WithEvents m_WBgui As HRUBalanceGUI 'Converge.Balance 
    Private WithEvents m_mfgui As MODFLOWGUI2
    Private WithEvents m_WRScngui As WRScenarios
    ''' <summary>
    ''' Path of the network file the steps work on; refreshed from m_Prefs at the start of every
    ''' pass.
    ''' </summary>
    Private m_ActiveMODSIMFile As String

    ''' <summary>
    ''' True when the selected scenario is not named Baseline; it decides whether copying the
    ''' Baseline MODFLOW workspace is offered.
    ''' </summary>
    Private scenarioON As Boolean
    ''' <summary>
    ''' 1 after ConvrgCheck runs to the end and 0 after it throws; SimulateIteration reads it to
    ''' choose between the finished-iteration path and blanking the file names.
    ''' </summary>
    Private m_QuerySucceeded As Integer

    ''' <summary>
    ''' Each delegate matches the signature of one marshalled target, so it can be passed to
    ''' Control.Invoke with its arguments packed in an Object array.
    ''' </summary>
    Private Delegate Sub HandleStatusUpdate(ByVal msg As String)
    Private Delegate Sub HandleMessage(ByVal msg As String)
    Private Delegate Sub HandleMessageModel(ByVal msg As String)
    Private Delegate Sub HandleLabelTxt(ByVal msg As String)
    Private Delegate Sub HandleClearMsg()
    Private Delegate Sub HandleUpdateConvgTbl()
    Private Delegate Sub HandleStepFont(ByVal node As TreeNode, ByVal style As FontStyle)
    Private Delegate Sub HandleBoxText(ByVal box As TextBox, ByVal text As String)

    ''' <summary>
    ''' While True, MODFLOWToMODSIM copies it into MODSIMOutputDS of its helper dialog; only the
    ''' SW_Ret.FlowsOUTPUT step raises it, around a single call.
    ''' </summary>
    Private RTOUPUTSTEP As Boolean = False

    Private WithEvents m_Prefs As ALVEROPreferences
    Private WithEvents m_MODFLOWOut As MODFLOWOutput

    ''' <summary>
    ''' Opens a MODFLOW dialog on its own, outside the iteration, with the iteration flag False.
    ''' </summary>
    Private Sub MODFLOW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MODFLOWRUN.Click

        Dim modflowgui As New MODFLOWGUI2(m_Prefs, False)
        modflowgui.ShowDialog()


    End Sub

    Private Sub MODSIM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MODSIMRUN.Click
        Dim msui As New ModelingMain(m_Prefs, False)
        msui.ShowDialog()

    End Sub

    ''' <summary>
    ''' Runs the setup sequence on the UI thread. Each dialog must close with OK, or the method
    ''' returns before any worker starts and the controls stay enabled. Only after all four succeed
    ''' are the worker and the timer started.
    ''' </summary>
    Private Sub ButtonSimulate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSimulate.Click
        Try

            ' Turns the user's screen saver off for the run; Timer_Tick and FormClosing write 1
            ' back when the run ends or the form closes.
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "0")

            ClearMsg()
            ' The True argument builds each dialog for iteration use; the network dialog's
            ' messages go to the model-output pane and the others to the message pane.
            m_mfgui = New MODFLOWGUI2(m_Prefs, True)
            AddHandler m_mfgui.onMessageOUT, AddressOf OnMessage
            m_msgui = New ModelingMain(m_Prefs, True)
            AddHandler m_msgui.onMessageOUT, AddressOf OnMessageMODELOut

            m_WBgui = New HRUBalanceGUI(m_Prefs, m_Prefs.m_ScnName, True)
            AddHandler m_WBgui.onMessageOUT, AddressOf OnMessage

            m_WRScngui = New WRScenarios(m_Prefs, True)
            AddHandler m_WRScngui.onMessageOUT, AddressOf OnMessage

            m_Prefs.PrepareScenarioRun()

            ' ShowDialog refuses a form that is already visible, so the dialog is shown once so
            ' its data loads into live controls, hidden, and then shown modally.
            m_WRScngui.Show()
            m_WRScngui.loadScenarioWRInfo()
            m_WRScngui.TextBoxScenarioName.Text = m_Prefs.m_ScnName
            m_WRScngui.Visible = False
            m_WRScngui.ShowDialog()
            If m_WRScngui.DialogResult <> DialogResult.OK Then Exit Sub

            m_msgui.ShowDialog()
            If m_msgui.DialogResult <> DialogResult.OK Then Exit Sub

            ' Both dialogs get the same active network file, and the box is locked so the user
            ' cannot point them at another file.
            m_ActiveMODSIMFile = m_Prefs.GetActiveMODSIMFile()
            m_mfgui.TextBoxMODSIMFile.Text = m_ActiveMODSIMFile
            m_WBgui.TextBoxMODSIMFile.Text = m_ActiveMODSIMFile
            m_WBgui.TextBoxMODSIMFile.Text = m_ActiveMODSIMFile
            m_WBgui.CheckBoxMODSIMReady.Checked = True
            m_WBgui.TextBoxMODSIMFile.Enabled = False

            ' For a non-Baseline scenario with no MODFLOW workspace yet, the user may copy the
            ' Baseline one. The source path swaps every occurrence of the scenario name for
            ' Baseline, e.g. D:\W\Scn1\MF with scenario Scn1 gives D:\W\Baseline\MF. The
            ' destination was just found missing, so CopyDirectory does not prompt again.
            ' Answering No stops the run.
            If scenarioON = True And Not Directory.Exists(m_Prefs.MODFLOWWorkSpace) Then
                Dim result As DialogResult = MessageBox.Show("Do you want to make a copy of the MODFLOW Baseline Folder for this scenario?", "MODFLOW Scenario", MessageBoxButtons.YesNo)
                If result = DialogResult.Yes Then
                    Me.OnMessage("     Copying to: " + m_Prefs.MODFLOWWorkSpace + "  ...")
                    If CopyDirectory(m_Prefs.MODFLOWWorkSpace.Replace(m_Prefs.m_ScnName, "Baseline"), m_Prefs.MODFLOWWorkSpace) Then
                        Me.OnMessage("     Success copying directory")
                    Else
                        Me.OnMessage("     Error copying directory")
                    End If
                Else
                    Me.OnMessage("     Execution Canceled")
                    Exit Sub
                End If

            End If


            ' Water-balance settings come after the workspace copy and before the MODFLOW dialog;
            ' cancelling either stops the run.
            m_WBgui.ShowDialog()
            If m_WBgui.DialogResult <> DialogResult.OK Then Exit Sub

            m_mfgui.TextBoxMODSIMFile.Text = m_ActiveMODSIMFile
            m_mfgui.TextBoxMODSIMFile.Enabled = False

            m_mfgui.ShowDialog()
            If m_mfgui.DialogResult <> DialogResult.OK Then Exit Sub

            ' The worker may show the dialogs again, so it gets a single-threaded apartment, as
            ' WinForms expects of threads running UI. The controls that start runs or change
            ' scenario stay disabled until Timer_Tick sees simulationInProgress False.
            thrMyThread = New System.Threading.Thread(AddressOf SimulateIteration)
            thrMyThread.SetApartmentState(ApartmentState.STA)
            thrMyThread.Start()
            Me.ButtonSimulate.Enabled = False
            Me.ComboBoxScenarioName.Enabled = False
            Me.ButtonNewScn.Enabled = False
            Me.ToolStripStatusLabelStatus.Text = " Simulation in Progress..."
            stpWtchTot2.Start()
            ' Ticks every 10000 ms, so the elapsed label refreshes at that rate and the end of the
            ' run is noticed up to ten seconds after it happens.
            processTimer.Interval = 10000
            processTimer.Start()
            simulationInProgress = True

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Invoke is synchronous, so the iteration thread waits until the grid has been refreshed on
    ''' the UI thread. The form is asked, as the grid has no handle until its tab is shown.
    ''' </summary>
    Private Sub UpdateConvgTbl()
        If Me.InvokeRequired Then
            Dim d As New HandleUpdateConvgTbl(AddressOf UpdateConvergenceTable)
            Me.Invoke(d)
        Else
            UpdateConvergenceTable()
        End If
    End Sub

    ''' <summary>
    ''' Sets the iteration label on the UI thread; Invoke blocks the worker until the text is set.
    ''' </summary>
    Private Sub ChangeLabelIterCount(ByVal Message As String)
        If Me.LabelIterCount.InvokeRequired Then
            Dim d As New HandleLabelTxt(AddressOf ChangeLabelIterCount_2)
            Me.Invoke(d, New Object() {Message})
        Else
            ChangeLabelIterCount_2(Message)
        End If

    End Sub

    Private Sub ChangeLabelIterCount_2(ByVal Message As String)
        Me.LabelIterCount.Text = Message

    End Sub

    ''' <summary>
    ''' Marks a step of the tree bold while it runs and regular again after, on the UI thread.
    ''' </summary>
    Private Sub ChangeStepFont(ByVal node As TreeNode, ByVal style As FontStyle)
        If Me.TreeViewIterSteps.InvokeRequired Then
            Dim d As New HandleStepFont(AddressOf ChangeStepFont)
            Me.Invoke(d, New Object() {node, style})
        Else
            node.NodeFont = New System.Drawing.Font(Me.TreeViewIterSteps.Font.Name, TreeViewIterSteps.Font.Size, style, Me.TreeViewIterSteps.Font.Unit, Me.TreeViewIterSteps.Font.GdiCharSet)
        End If
    End Sub

    ''' <summary>
    ''' Sets a text box of one of the dialogs, which this form's thread owns, on that thread.
    ''' </summary>
    Private Sub SetBoxText(ByVal box As TextBox, ByVal text As String)
        If Me.InvokeRequired Then
            Dim d As New HandleBoxText(AddressOf SetBoxText)
            Me.Invoke(d, New Object() {box, text})
        Else
            box.Text = text
        End If
    End Sub
    ''' <summary>
    ''' Reloads the convergence grid with every ScenariosINFO row of the current scenario, newest
    ''' RunID first, and refreshes convergCriteria. The criterion starts at 9999, so when MaxOfDiff
    ''' of the current run is blank, the convergence test still counts as not converged unless the
    ''' threshold is 9999 or more.
    ''' </summary>
    Public Sub UpdateConvergenceTable()
        convergCriteria = 9999
        Dim m_db As New MyDBUtils(m_Prefs.m_ScnDB, False)
        Dim dt = m_db.GetTableFromDB("SELECT * FROM ScenariosINFO WHERE [Scenario] = '" & EscapeSqlText(m_Prefs.m_ScnName) & "' ORDER BY ScenariosINFO.RunID DESC;", "ScenariosINFO")
        If dt.Rows.Count > 0 Then
            ' The criterion comes from m_Prefs's current run row, not from the grid rows just
            ' read.
            If m_Prefs.GetScenarioRunInfoRow("MaxOfDiff") <> "" Then convergCriteria = CSng(m_Prefs.GetScenarioRunInfoRow("MaxOfDiff"))
            DataGridViewConverg.DataSource = dt
            DataGridViewConverg.AutoResizeColumns()
            TabControlConverg.SelectTab(Me.TabPageConvgTbl)
            Me.Refresh()
        Else
            ' With no rows the grid keeps its old data and convergCriteria stays 9999.
            MessageBox.Show("Scenario not found in the ALVERO database.  Change the scenario before continuing")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the name can sit inside a quoted SQL literal, e.g. a'b becomes
    ''' a''b; Nothing gives an empty string.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Runs on the worker thread. Each pass of the While loop is one iteration: it prepares the run
    ''' row, copies the base network over the active file and runs the checked tree steps in order.
    ''' The loop leaves at Exit While after one pass unless the convergence test issues Continue
    ''' While.
    ''' </summary>
    Private Sub SimulateIteration()

        ' When True, the steps show their dialogs again on each pass. It starts False and the
        ' convergence branch sets it False again, so the DialogResult each dialog was left with
        ' during setup decides whether those steps go on.
        Dim checkIterNode As Boolean = False

        While 1


            m_Prefs.PrepareScenarioRun()

            UpdateConvgTbl()
            ' A pending reset from the reset button or from creating a scenario sets RunIndex to
            ' 0. The flag is cleared only after the label shows the run, so one reset covers one
            ' pass.
            If m_Prefs.resetRunIndex = True Then m_Prefs.SetScenarioRunInfoRow("RunIndex", 0)

            Dim readFromMODFLOW As Boolean = False
            ' The run type follows the network dialog's radio button: SIM when simulation is
            ' chosen, CAL otherwise.
            If m_msgui.RadioButtonSimulation.Checked Then
                m_Prefs.SetScenarioRunInfoRow("RunType", "SIM")
            Else
                m_Prefs.SetScenarioRunInfoRow("RunType", "CAL")
            End If

            m_ActiveMODSIMFile = m_Prefs.GetActiveMODSIMFile()
            ' The dialogs' text boxes belong to the UI thread, so SetBoxText marshals these
            ' writes.
            SetBoxText(m_mfgui.TextBoxMODSIMFile, m_ActiveMODSIMFile)
            SetBoxText(m_WBgui.TextBoxMODSIMFile, m_ActiveMODSIMFile)

            m_Prefs.GetPreviousFile()



            Me.ChangeLabelIterCount("Current " & m_Prefs.GetScenarioRunInfoRow("RunType") & " run : Index (" & m_Prefs.GetScenarioRunInfoRow("RunIndex") & ") RunID (" & m_Prefs.GetScenarioRunInfoRow("RunID") & ")")


            m_Prefs.resetRunIndex = False

            ' scenarioON follows the name: exactly Baseline gives False, any other name True.
            If m_Prefs.m_ScnName = "Baseline" Then
                Me.scenarioON = False
            Else
                Me.scenarioON = True
            End If

            ' Overwrites the active file with the scenario's base network, so every pass starts
            ' from the same network and the steps below build on it; the True argument allows the
            ' overwrite.
            File.Copy(m_Prefs.GetScenarioInfoRow("MODSIMBaseNet"), m_ActiveMODSIMFile, True)

            Dim stpWtchTot As New Stopwatch
            stpWtchTot.Start()

            ' Top-level nodes run in tree order and their children in theirs, so reordering the
            ' tree reorders the work. Each node is bold while visited, even if unchecked, and a
            ' node whose Name matches no Case does nothing.
            For Each NODE1 As TreeNode In Me.TreeViewIterSteps.Nodes
                ChangeStepFont(NODE1, FontStyle.Bold)
                If NODE1.Checked Then
                    Select Case NODE1.Name
                        Case "MODSIMNet"
                            For Each node2 As TreeNode In NODE1.Nodes
                                ChangeStepFont(node2, FontStyle.Bold)
                                If node2.Checked Then
                                    Select Case node2.Name
                                        Case "NodeSubHRU"
                                            m_msgui.CreateSubHRUs(m_ActiveMODSIMFile)
                                        Case "SW_WRScenarios"
                                            If checkIterNode Then
                                                m_WRScngui.Show()
                                                m_WRScngui.loadScenarioWRInfo()
                                                m_WRScngui.TextBoxScenarioName.Text = m_Prefs.m_ScnName
                                                m_WRScngui.Visible = False
                                                m_WRScngui.ShowDialog()


                                            End If
                                        Case "SW_TSeries"
                                            m_msgui.LoadMODSIMTimeSeries(m_ActiveMODSIMFile)
                                        Case "SW_Flood"
                                            m_msgui.MODSIMProcessFlood(m_ActiveMODSIMFile)
                                        Case "SW_WRights"
                                            ' Water-rights processing uses the cost option chosen
                                            ' in the scenario dialog.
                                            m_msgui.MODSIMProcessWRights(m_ActiveMODSIMFile, m_WRScngui.WRCostOption)

                                    End Select
                                End If
                                ChangeStepFont(node2, FontStyle.Regular)

                            Next
                        Case "MODSIMMain"
                            ' A MODFLOW dialog not yet marked ready is shown again only when
                            ' checkIterNode is True; the pass stops unless its last DialogResult
                            ' is OK.
                            If Not m_mfgui.GW_ITERATIONREADY Then
                                m_mfgui.TextBoxMODSIMFile.Text = m_ActiveMODSIMFile
                                m_mfgui.TextBoxMODSIMFile.Enabled = False
                                If checkIterNode Then m_mfgui.ShowDialog()
                                If m_mfgui.DialogResult <> DialogResult.OK Then Exit Sub
                            End If

                            ' The same rule holds for the water-balance dialog, with the same
                            ' workspace-copy offer as during setup.
                            If Not m_WBgui.WB_ITERATIONREADY Then
                                m_WBgui.TextBoxMODSIMFile.Text = m_ActiveMODSIMFile
                                m_WBgui.CheckBoxMODSIMReady.Checked = True
                                m_WBgui.TextBoxMODSIMFile.Enabled = False

                                If scenarioON = True And Not Directory.Exists(m_Prefs.MODFLOWWorkSpace) Then
                                    Dim result As DialogResult = MessageBox.Show("Do you want to make a copy of the MODFLOW Baseline Folder for this scenario?", "MODFLOW Scenario", MessageBoxButtons.YesNo)
                                    'Copy MODFLOW Base Files here
                                    If result = DialogResult.Yes Then
                                        Me.OnMessage("     Copying to: " + m_Prefs.MODFLOWWorkSpace + "  ...")

                                        If CopyDirectory(m_Prefs.MODFLOWWorkSpace.Replace(m_Prefs.m_ScnName, "Baseline"), m_Prefs.MODFLOWWorkSpace) Then
                                            Me.OnMessage("     Success copying directory")
                                        Else
                                            Me.OnMessage("     Error copying directory")
                                        End If
                                    Else
                                        Me.OnMessage("     Execution Canceled")
                                        Exit Sub
                                    End If

                                End If
                                If checkIterNode Then m_WBgui.ShowDialog()
                                If m_WBgui.DialogResult <> DialogResult.OK Then Exit Sub

                            End If

                            For Each SUBNODE As TreeNode In NODE1.Nodes
                                ChangeStepFont(SUBNODE, FontStyle.Bold)

                                If SUBNODE.Checked Then

                                    Select Case SUBNODE.Name
                                        Case "SW_Ret.Flows"
                                            ' RunIndex 0 is the first iteration and has no MODFLOW
                                            ' results to bring back. On later passes the import
                                            ' runs and readFromMODFLOW is set, so the output step
                                            ' after MODSIM runs too. The test compares text, so
                                            ' RunIndex must read exactly 0.
                                            If m_Prefs.GetScenarioRunInfoRow("RunIndex") <> "0" Then
                                                Me.MODFLOWToMODSIM()
                                                readFromMODFLOW = True
                                            Else
                                                Me.OnMessage(" ***********" + vbCrLf + "First Iteration - No Return flows imported to MODSIM Network")
                                            End If
                                        Case "SW_ImpFastReturns"
                                            ' A failure while importing fast returns is logged and
                                            ' the step skipped, so the pass still goes on to run
                                            ' MODSIM.
                                            Try
                                                If m_Prefs.GetScenarioRunInfoRow("RunIndex") <> "0" Then
                                                    Me.OnMessage("     Importing Fast Returns to MODSIM File ...")
                                                    SetBoxText(m_WBgui.TextBoxMODSIMFile, m_ActiveMODSIMFile)
                                                    m_WBgui.LoadFastReturns(m_ActiveMODSIMFile)
                                                    Me.OnMessage("     Active File: " + m_ActiveMODSIMFile)
                                                Else
                                                    Me.OnMessage(" ***********" + vbCrLf + "First Iteration - No Fast returns imported to MODSIM Network")
                                                End If

                                            Catch ex As Exception
                                                Me.OnMessage("ERROR*****" + " ______________________________" + vbCrLf + _
                                                             "  PROBLEM WITH FAST RETURNS ASSIGNMENT.  IGNORED THIS ITERATION." + vbCrLf + vbCrLf + _
                                                             "ERROR*****" + " ______________________________")
                                            End Try
                                        Case "SW_ExeMODSIM"

                                            Me.OnMessage("_____________________________________" + vbCrLf + " Processing: " + m_ActiveMODSIMFile)

                                            ' Runs the network model on the active file; the
                                            ' convergence step later finds its output by renaming
                                            ' .xy to OUTPUT.mdb.
                                            m_msgui.MODSIMITERATION(m_ActiveMODSIMFile)
                                            If readFromMODFLOW Then

                                            End If

                                        Case "SW_Ret.FlowsOUTPUT"
                                            ' Repeats the MODFLOW import with RTOUPUTSTEP raised,
                                            ' so the helper is built with MODSIMOutputDS True. The
                                            ' flag is lowered right after, so the earlier import
                                            ' step on the next pass sees False.
                                            If readFromMODFLOW Then
                                                Me.RTOUPUTSTEP = True
                                                Me.MODFLOWToMODSIM()
                                                Me.RTOUPUTSTEP = False
                                            Else
                                                Me.OnMessage(" ***********" + vbCrLf + "First Iteration detected - No Return flows imported to MODSIM OUTPUT")

                                            End If


                                    End Select
                                End If
                                ChangeStepFont(SUBNODE, FontStyle.Regular)

                            Next

                        Case "WaterBalance"
                            ' Loads the network file and both RCH files into the water-balance
                            ' dialog before its substeps, which work on that loaded data.
                            SetBoxText(m_WBgui.TextBoxMODSIMFile, m_ActiveMODSIMFile)
                            Me.OnMessage("     Loading MODSIM File: " + m_WBgui.TextBoxMODSIMFile.Text)
                            m_WBgui.LoadMODSIMFile(m_ActiveMODSIMFile)
                            Me.OnMessage("     Loading RCH File: " + m_WBgui.TextBoxModflowFile.Text)
                            m_WBgui.GetRCHFileMason()
                            Me.OnMessage("     Loading RCH File: " + m_WBgui.TextBoxModflow_2File.Text)
                            m_WBgui.GetRCHFileSmith()
                            For Each SUBNODE As TreeNode In NODE1.Nodes
                                ChangeStepFont(SUBNODE, FontStyle.Bold)
                                If SUBNODE.Checked Then
                                    Select Case SUBNODE.Name
                                        Case "WB_Exe"
                                            m_WBgui.WATERBALANCEITERATION(m_ActiveMODSIMFile)
                                        Case "WB_Exp_SFR"
                                            m_WBgui.WATERBALANCEITERATIONSFR()
                                    End Select
                                End If
                                ChangeStepFont(SUBNODE, FontStyle.Regular)

                            Next


                        Case "GW"

                            If Not m_mfgui.GW_ITERATIONREADY Then
                                If checkIterNode Then m_mfgui.ShowDialog()
                                If m_mfgui.DialogResult <> DialogResult.OK Then Exit Sub
                            End If

                            ' Two separate dialog instances run the two models at the same time,
                            ' each on its own thread started with the model name as its argument.
                            ' Both Joins must return before the step ends, so later steps see the
                            ' results of both models; the order of the Joins makes no difference.
                            Dim m_MFMasonGUI As MODFLOWGUI2
                            Dim m_MFSmithGUI As MODFLOWGUI2
                            m_MFMasonGUI = New MODFLOWGUI2(m_Prefs, True)
                            AddHandler m_MFMasonGUI.onMessageOUT, AddressOf OnMessage
                            m_MFMasonGUI.GW_ITERATIONREADY = True

                            Dim thrMasonMFThread As New System.Threading.Thread(AddressOf m_MFMasonGUI.GW_MODFLOWRUNITERATION)

                            m_MFSmithGUI = New MODFLOWGUI2(m_Prefs, True)
                            AddHandler m_MFSmithGUI.onMessageOUT, AddressOf OnMessage
                            m_MFSmithGUI.GW_ITERATIONREADY = True
                            Dim thrSmithMFThread As New System.Threading.Thread(AddressOf m_MFSmithGUI.GW_MODFLOWRUNITERATION)
                            thrMasonMFThread.Start("Mason")
                            thrSmithMFThread.Start("Smith")
                            thrSmithMFThread.Join()
                            thrMasonMFThread.Join()
                            m_MFMasonGUI.Close()
                            m_MFSmithGUI.Close()

                        Case "ConvrgCheck"

                            ' The output database sits beside the network file: C:\run\net.xy
                            ' gives C:\run\netOUTPUT.mdb. Replace changes every .xy in the path.
                            Dim currentFile As String = m_ActiveMODSIMFile.Replace(".xy", "OUTPUT.mdb")

                            m_Prefs.SetScenarioRunInfoRow("currentFile", currentFile)
                            m_Prefs.SetScenarioRunInfoRow("User", System.Environment.UserName)
                            m_Prefs.SetScenarioRunInfoRow("IWRAvg", m_WBgui.RadioButtonIWRAvg.Checked.ToString)
                            ' The IWR choice is stored both on this run and as the general default
                            ' for later runs.
                            m_Prefs.SetGeneralInfoRow("Default IWR Avg", m_WBgui.RadioButtonIWRAvg.Checked.ToString)

                            Dim previousFile As String = m_Prefs.GetPreviousFile()

                            m_Prefs.SetScenarioRunInfoRow("previousFile", previousFile)


                            ' m_QuerySucceeded is 1 when ConvrgCheck ran to the end and 0 when it
                            ' threw. With no previous file it is set to 1, so the first iteration
                            ' still reports as finished.
                            If previousFile <> "" Then Me.OnMessage(Me.ConvrgCheck(currentFile, previousFile)) Else m_QuerySucceeded = 1

                            ' Success path: logs the time of this pass from its own stopwatch. For
                            ' 1 h 2 min 3.567 s the line reads 01:02:03.57, as the milliseconds
                            ' are divided by 10 and printed with two digits.
                            If m_QuerySucceeded > 0 Then
                                Me.OnMessage(("_____________________________________" & vbCrLf & "  Finished iteration " & m_Prefs.GetScenarioRunInfoRow("RunIndex")) & vbCrLf)
                                UpdateConvgTbl()

                                Dim tspCounter As System.TimeSpan = stpWtchTot.Elapsed
                                Dim strTotTime As String = _
                                    String.Format("{0:00}:{1:00}:{2:00}.{3:00}", _
                                                  tspCounter.Hours, tspCounter.Minutes, _
                                                  tspCounter.Seconds, tspCounter.Milliseconds / 10)
                                Me.OnMessage("Elapsed Iteration Time = " + strTotTime)
                                Me.OnMessage(" ")


                                ' In converge mode, a criterion above the threshold starts another
                                ' pass: MaxOfDiff 0.8 against 0.5 loops, while 0.3 falls through
                                ' and ends the run. The 2 s pause comes before the comparison.
                                ' Continue While also skips any tree nodes after this one and this
                                ' pass's scenario analysis.
                                If Me.RadioButtonIterConverge.Checked Then
                                    Threading.Thread.Sleep(2000)
                                    If convergCriteria > CSng(Me.TextBoxConverg.Text) Then
                                        checkIterNode = 0
                                        Continue While
                                    End If
                                End If
                            Else
                                ' A failed check blanks both file names on the run row; the loop
                                ' then ends after this pass.
                                Me.OnMessage("_____________________________________" & vbCrLf & "  Finished Processing - Iteration inclomplete.")
                                m_Prefs.SetScenarioRunInfoRow("currentFile", "")
                                m_Prefs.SetScenarioRunInfoRow("previousFile", "")

                            End If

                            ' The calibration output path is derived from the calibration network
                            ' path in the same way as currentFile.
                            If Me.CheckBoxAnalysis.Checked Then
                                Dim calibrationFile As String = m_msgui.TextBoxCALNetwork.Text.Replace(".xy", "OUTPUT.mdb")
                                Me.ScenarioAnalysis(currentFile, calibrationFile)
                            End If


                    End Select
                End If
                ChangeStepFont(NODE1, FontStyle.Regular)

            Next

            Exit While
        End While
        ' Timer_Tick picks this up on its next tick and re-enables the controls.
        Me.simulationInProgress = False

        ' Shown on the form's thread, as the box disables the forms that thread owns.
        Me.Invoke(New HandleMessage(AddressOf MessageBox.Show), New Object() {"  Simulation Finished."})
        thrMyThread.Abort()
    End Sub

    ''' <summary>
    ''' Runs the simulate handler with no sender or event arguments, which it does not use.
    ''' </summary>
    Private Sub Button1_ClickTH()

        Me.ButtonSimulate_Click(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Copies a folder tree, overwriting same-named files, and returns True when done. A missing
    ''' source throws DirectoryNotFoundException. If the destination exists and bQuiet is False, the
    ''' user may cancel, and Exit Function then returns the Boolean default False. Recursive calls
    ''' pass bQuiet True, so only the top level asks.
    ''' </summary>
    Function CopyDirectory(ByVal Src As String, ByVal Dest As String, Optional ByVal bQuiet As Boolean = False) As Boolean
        If Not Directory.Exists(Src) Then _
            Throw New DirectoryNotFoundException("The directory " & Src & " does not exists")

        If Directory.Exists(Dest) AndAlso Not bQuiet Then _
            If Windows.Forms.MessageBox.Show("directory " & Dest & " already exists." & vbCrLf & _
                    "If you continue, any files with the same name will be overwritten", _
                     "Continue?", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) _
                     = DialogResult.Cancel Then Exit Function

        ' Adds a trailing separator so child names can be appended directly, e.g. D:\a becomes
        ' D:\a\.
        If Dest.Substring(Dest.Length - 1, 1) <> Path.DirectorySeparatorChar Then _
            Dest &= Path.DirectorySeparatorChar

        If Not Directory.Exists(Dest) Then Directory.CreateDirectory(Dest)

        For Each FSO As String In Directory.GetFileSystemEntries(Src)
            If Directory.Exists(FSO) Then
                ' Subfolders whose names start with .svn are left out; all other folders are
                ' copied recursively.
                If Not Path.GetFileName(FSO).StartsWith(".svn") Then
                    CopyDirectory(FSO, Dest & Path.GetFileName(FSO), True)

                End If
            Else
                File.Copy(FSO, Dest & Path.GetFileName(FSO), True)

            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Compares the current output database with the previous one and writes the measures to the
    ''' ScenariosINFO row of m_Prefs.runID. It returns a tab-separated log read back from that row.
    ''' A measure whose query returns no row is left out of the UPDATE, so its column keeps its old
    ''' value. The saved queries live in the scenario database, and later ones select from earlier
    ''' ones by name.
    ''' </summary>
    Private Function ConvrgCheck(ByVal currentFile As String, ByVal previousFile As String) As String
        Dim logmsg As String = ""


        Try

            Dim m_db As New MyDBUtils(m_Prefs.m_ScnDB, False)
            Dim query = ""
            Dim dt As DataTable = Nothing
            Dim dt2, dt3, dt4, dt5 As DataTable
            Dim dtPrev As DataTable = Nothing
            Dim dt6 As DataTable

            ' With no previous file, dt and dtPrev stay Nothing and only the current-file measures
            ' are written.
            If Not File.Exists(previousFile) Then

            Else
                ' DiffOutflows pairs the flow of each ANN_Deplet_From_ link per time step in the
                ' previous run (Flow_0) and the current run (Flow_1), named by the link's
                ' from-node. DiffInflows does the same for ANN_Accretion links, named by their
                ' to-node.
                query = "SELECT NodesInfo.NName, LinksOutput_0.TSIndex, LinksOutput_0.Flow AS Flow_0, LinksOutput.Flow AS Flow_1, Abs([Flow_0]-[Flow_1]) AS DiffOut "
                query += " FROM (((SELECT * FROM LinksInfo IN '" + currentFile + "') AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + previousFile + "')  AS LinksOutput_0 ON LinksInfo.LNumber = LinksOutput_0.LNumber)"
                query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "') AS LinksOutput ON (LinksOutput_0.TSIndex = LinksOutput.TSIndex) AND (LinksOutput_0.LNumber = LinksOutput.LNumber)) "
                query += " INNER JOIN (SELECT * FROM NodesInfo IN '" + currentFile + "') AS NodesInfo ON LinksInfo.FromNode = NodesInfo.NNumber"
                query = query & " WHERE (((LinksInfo.LName) Like 'ANN_Deplet_From_%'));"
                CreateUpdateQueryinDB(m_db, query, "DiffOutflows")

                query = "SELECT NodesInfo.NName, LinksOutput_0.TSIndex, LinksOutput_0.Flow AS Inflow_0, LinksOutput.Flow AS Inflow_1, Abs([Inflow_0]-[Inflow_1]) AS DiffIn"
                query = query & " FROM (((SELECT * FROM LinksInfo IN '" + currentFile + "')  AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + previousFile + "')  AS LinksOutput_0 ON LinksInfo.LNumber = LinksOutput_0.LNumber) "
                query = query & " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "')  AS LinksOutput ON (LinksOutput_0.TSIndex = LinksOutput.TSIndex) AND (LinksOutput_0.LNumber = LinksOutput.LNumber)) "
                query = query & " INNER JOIN (SELECT * FROM NodesInfo IN '" + currentFile + "')  AS NodesInfo ON LinksInfo.ToNode = NodesInfo.NNumber"
                query = query & " WHERE (((LinksInfo.LName) Like 'ANN_Accretion%'));"
                CreateUpdateQueryinDB(m_db, query, "DiffInflows")

                ' DiffABSNet compares each node's inflow minus outflow per time step between the
                ' two runs. E.g. previous 10 in and 4 out (6), current 9 in and 5 out (4), gives
                ' diff 2. The LEFT JOIN keeps nodes with outflows but no inflow rows; their diff
                ' is Null, which the aggregates skip.
                query = "SELECT DiffInflows.NName, DiffInflows.TSIndex, DiffInflows.Inflow_0, DiffOutflows.Flow_0, DiffInflows.Inflow_1, DiffOutflows.Flow_1, Abs(([Inflow_0]-[Flow_0])-([Inflow_1]-[Flow_1])) AS diff"
                query = query & " FROM DiffOutflows LEFT JOIN DiffInflows ON (DiffOutflows.NName = DiffInflows.NName) AND (DiffOutflows.TSIndex = DiffInflows.TSIndex);"
                CreateUpdateQueryinDB(m_db, query, "DiffABSNet")

                ' Max, Min and Avg of diff become the return-flow measures; MaxOfdiff is the value
                ' the iteration loop tests.
                query = " SELECT Max(DiffABSNet.diff) AS MaxOfdiff, Min(DiffABSNet.diff) AS MinOfdiff, Avg(DiffABSNet.diff) AS AvgOfdiff FROM DiffABSNet;"
                dt = m_db.GetTableFromDB(query, "ConvergInfo")

                Try
                    ' The previous-run comparison needs a Flow_MF column in both files; Exit Try
                    ' leaves dtPrev Nothing, and any error in this block has the same result.
                    dt5 = m_db.GetTableFromDB("SELECT * FROM LinksOutput IN '" + previousFile + "'", "LinkOUTPrev")
                    If Not dt5.Columns.Contains("Flow_MF") Then Exit Try
                    dt5 = m_db.GetTableFromDB("SELECT * FROM LinksOutput IN '" + currentFile + "'", "LinkOUTPrev")

                    If Not dt5.Columns.Contains("Flow_MF") Then Exit Try


                    ' For links with positive Flow_MF in both runs, matched by date and link name,
                    ' this takes the largest and the mean rounded gap between the current Flow_MF
                    ' and the previous Flow.
                    query = "SELECT Max(Round(Abs([MS_CompareStreamFlows].[Flow_MF]-[MS_CompareStreamFlows-1].[Flow_1]),2)) AS MaxMSMFFlowDiff, Avg(Round(Abs([MS_CompareStreamFlows].[Flow_MF]-[MS_CompareStreamFlows-1].[Flow_1]),2)) AS AvgMSMFFlowDiff"
                    query += " FROM"
                    query += " (SELECT  TimeSteps.TSDate, LinksInfo.LName, LinksOutput.Flow AS Flow, LinksOutput.Flow_MF AS Flow_MF"
                    query += " FROM (SELECT * FROM TimeSteps IN '" + currentFile + "') AS TimeSteps "
                    query += " INNER JOIN ((SELECT * FROM LinksInfo IN '" + currentFile + "') AS LinksInfo "
                    query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "') AS LinksOutput ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex"
                    query += " WHERE(((LinksOutput.Flow_MF) > 0))"
                    query += " ) AS MS_CompareStreamFlows INNER JOIN "
                    query += " (SELECT  TimeSteps_1.TSDate, LinksInfo_1.LName, LinksOutput_1.Flow AS Flow_1, LinksOutput_1.Flow_MF AS Flow_MF_1"
                    query += " FROM (SELECT * FROM TimeSteps IN '" + previousFile + "') AS TimeSteps_1 "
                    query += " INNER JOIN ((SELECT * FROM LinksInfo IN '" + previousFile + "') AS LinksInfo_1 "
                    query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + previousFile + "') AS LinksOutput_1 ON LinksInfo_1.LNumber = LinksOutput_1.LNumber) ON TimeSteps_1.TSIndex = LinksOutput_1.TSIndex"
                    query += " WHERE(((LinksOutput_1.Flow_MF) > 0))"
                    query += " ) AS [MS_CompareStreamFlows-1] ON (MS_CompareStreamFlows.TSDate = [MS_CompareStreamFlows-1].TSDate) AND (MS_CompareStreamFlows.LName = [MS_CompareStreamFlows-1].LName);"
                    dtPrev = m_db.GetTableFromDB(query, "ConvergInfo_5")

                Catch ex As Exception

                End Try

            End If

            ' This returns without assigning m_QuerySucceeded, so the caller acts on the value left
            ' by the previous check.
            If Not File.Exists(currentFile) Then Return " No output file found"

            ' Depletion measures compare each ANN_Depl link's LMax with its flow. HAVING gives no
            ' row unless both the largest and the mean of LMax minus Flow are positive, and then
            ' the depletion columns are not updated.
            query = "SELECT Max(abs([LMax]-[Flow])) AS Depletion_MaxDiff, Avg([LMax]-[Flow]) AS Depletion_AvgDiff"
            query += " FROM (SELECT * FROM LinksInfo IN '" + currentFile + "') AS LinksInfo "
            query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "') AS LinksOutput ON LinksInfo.LNumber = LinksOutput.LNumber"
            query += " WHERE (((LinksInfo.LName) Like 'ANN_Depl%'))"
            query += " HAVING (((Max([LMax]-[Flow]))>0) AND ((Avg([LMax]-[Flow]))>0));"

            dt2 = m_db.GetTableFromDB(query, "ConvergInfo_2")

            ' Total shortage of demand nodes, leaving out names that end in the four listed
            ' suffixes; in these LIKE patterns % matches any text and _ any single character.
            query = "SELECT Sum(DEMOutput.Shortage) AS SumOfShortage"
            query += " FROM (SELECT * FROM NodesInfo IN '" + currentFile + "') AS NodesInfo "
            query += " INNER JOIN (SELECT * FROM DEMOutput IN '" + currentFile + "') AS DEMOutput ON NodesInfo.NNumber = DEMOutput.NNo"
            query += " WHERE (((NodesInfo.NType)='Demand') AND ((NodesInfo.NName) Not Like '%_NDOWPonds' And (NodesInfo.NName) Not Like '%_NDOWFields' And (NodesInfo.NName) Not Like '%_Only' And (NodesInfo.NName) Not Like '%_Purchased'))"

            dt3 = m_db.GetTableFromDB(query, "ConvergInfo_3")

            ' The per-run MODFLOW-to-MODSIM measure exists only when LinksOutput has a flow_MF
            ' column; otherwise, or on error, dt4 stays Nothing.
            Try
                query = "SELECT * FROM LinksOutput IN '" + currentFile + "'"
                Dim dt_2 As DataTable = m_db.GetTableFromDB(query, "MODSIMOut_4")
                If dt_2.Columns.Contains("flow_MF") Then


                    query = "SELECT  Max(abs([flow_MF]-[Flow])) AS MaxMSMFFLowDiff, Avg([flow_MF]-[Flow]) AS AvgMSMFFLowDiff"
                    query += " FROM (SELECT * FROM TimeSteps IN '" + currentFile + "') AS TimeSteps "
                    query += " INNER JOIN ((SELECT * FROM LinksInfo IN '" + currentFile + "') AS LinksInfo "
                    query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "') AS LinksOutput ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex"
                    query += " WHERE(((LinksOutput.Flow_MF) > 0))"
                    dt4 = m_db.GetTableFromDB(query, "ConvergInfo_4")
                End If

            Catch ex As Exception

            End Try


            ' Gauge gains and losses: every gauge of the GeoMODSIM database is crossed with every
            ' time step, then left-joined to the Sink and Supply links named after it, so missing
            ' flows count as 0. The gauge name is the link name up to _Calib, e.g. G1_Calib_Sink
            ' gives G1. NetGaugeCalFlow sums supply minus sink; two gauges are excluded.
            query = "SELECT Sum(IIf(IsNull([CalSupply2].[Flow]),0,[CalSupply2].[Flow])) AS NetGain, Sum(IIf(IsNull([CalSink2].[Flow]),0,[CalSink2].[Flow])) AS NetLoss, Sum(IIf(IsNull([CalSupply2].[Flow]),0,[CalSupply2].[Flow])-IIf(IsNull([CalSink2].[Flow]),0,[CalSink2].[Flow])) AS NetGaugeCalFlow "
            query += " FROM (SELECT * FROM TimeSteps IN '" + currentFile + "')  AS TimeSteps "
            query += " INNER JOIN ((SELECT modsim_gauges.MOD_Name, modsim_gauges.TSIndex, CalSink.Flow"
            query += " FROM (SELECT MG.MOD_Name, Tsteps.TSIndex "
            query += " FROM (SELECT * FROM modsim_gauges IN '" & m_Prefs.GetGeneralInfoRow("GeoMODSIM DB FIle") & "')  AS MG, (SELECT * "
            query += " FROM TimeSteps IN '" + currentFile + "')  AS Tsteps)  AS modsim_gauges "
            query += " LEFT JOIN (SELECT Left([LinksInfo].[LName],InStr([LinksInfo].[LName],'_Calib')-1) AS Gauge, 'Sink' AS Type, LinksOutput.TSIndex, LinksOutput.Flow "
            query += " FROM (SELECT * FROM LinksInfo IN '" + currentFile + "')  AS LinksInfo "
            query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "')  AS LinksOutput ON LinksInfo.LNumber = LinksOutput.LNumber "
            query += " WHERE (((LinksInfo.LName) Like '%Sink')))  AS CalSink ON (modsim_gauges.TSIndex = CalSink.TSIndex) AND (modsim_gauges.MOD_Name = CalSink.Gauge))  AS CalSink2 "
            query += " INNER JOIN (SELECT modsim_gauges.MOD_Name, modsim_gauges.TSIndex, CalSupply.Flow "
            query += " FROM (SELECT MG.MOD_Name, Tsteps.TSIndex FROM (SELECT * FROM modsim_gauges IN '" & m_Prefs.GetGeneralInfoRow("GeoMODSIM DB FIle") & "')  AS MG, "
            query += " (SELECT * FROM TimeSteps IN '" + currentFile + "')  AS Tsteps)  AS modsim_gauges "
            query += " LEFT JOIN (SELECT Left([LinksInfo].[LName],InStr([LinksInfo].[LName],'_Calib')-1) AS Gauge, 'Supply' AS Type, LinksOutput.TSIndex, LinksOutput.Flow "
            query += " FROM (SELECT * FROM LinksInfo IN '" + currentFile + "')  AS LinksInfo "
            query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "')  AS LinksOutput ON LinksInfo.LNumber = LinksOutput.LNumber "
            query += " WHERE (((LinksInfo.LName) Like '%Supply')))  AS CalSupply ON (modsim_gauges.MOD_Name = CalSupply.Gauge) AND (modsim_gauges.TSIndex = CalSupply.TSIndex))  AS CalSupply2 "
            query += " ON (CalSink2.MOD_Name = CalSupply2.MOD_Name) AND (CalSink2.TSIndex = CalSupply2.TSIndex)) ON TimeSteps.TSIndex = CalSink2.TSIndex "
            query += " WHERE (((CalSink2.MOD_Name) Not Like 'Desert_Ck' And (CalSink2.MOD_Name) Not Like 'BP_Outflow'));"
            dt6 = m_db.GetTableFromDB(query, "ConvergInfo_6")

            ' RunType is always set, so the statement stays valid when no measure is added; each
            ' later clause is appended only when its table exists and has a row.
            query = " UPDATE ScenariosINFO SET ScenariosINFO.RunType = '" & m_Prefs.GetScenarioRunInfoRow("RunType") & "'"

            If dt IsNot Nothing Then
                ' GetConvergValue turns a Null aggregate into 9999 before it is written.
                query += " , ScenariosINFO.MaxOfdiff = " & CStr(GetConvergValue(dt.Rows(0)("MaxOfdiff")))
                query += " , ScenariosINFO.MinOfdiff =" & CStr(GetConvergValue(dt.Rows(0)("MinOfdiff")))
                query += ", ScenariosINFO.AvgOfdiff =" & CStr(GetConvergValue(dt.Rows(0)("AvgOfdiff")))

            End If

            If dt2.Rows.Count > 0 Then

                query += " , ScenariosINFO.DepletionConvgAvg = " & CStr(GetConvergValue(dt2.Rows(0)("Depletion_AvgDiff")))
                query += " , ScenariosINFO.DepletionConvgMax = " & CStr(GetConvergValue(dt2.Rows(0)("Depletion_MaxDiff")))

            Else
                'No depletions found for the routine

            End If

            If dt3.Rows.Count > 0 Then

                query += " , ScenariosINFO.TotDemShortage = " & CStr(GetConvergValue(dt3.Rows(0)("SumOfShortage")))

            End If

            If dt4 IsNot Nothing Then
                If dt4.Rows.Count > 0 Then
                    query += " , ScenariosINFO.MaxMSMF_FlowConvg = " & CStr(GetConvergValue(dt4.Rows(0)("MaxMSMFFLowDiff")))
                    query += " , ScenariosINFO.AvgMSMF_FlowConvg = " & CStr(GetConvergValue(dt4.Rows(0)("AvgMSMFFLowDiff")))

                End If

            End If

            If dtPrev IsNot Nothing Then
                If dtPrev.Rows.Count > 0 Then
                    query += " , ScenariosINFO.MaxMSMF_FlowConvg_Prev = " & CStr(GetConvergValue(dtPrev.Rows(0)("MaxMSMFFLowDiff")))
                    query += " , ScenariosINFO.AvgMSMF_FlowConvg_Prev = " & CStr(GetConvergValue(dtPrev.Rows(0)("AvgMSMFFLowDiff")))
                End If
            End If


            If dt6 IsNot Nothing Then
                If dt6.Rows.Count > 0 Then
                    query += " , ScenariosINFO.MS_NetGaugeGains = " & CStr(GetConvergValue(dt6.Rows(0)("NetGain")))
                    query += " , ScenariosINFO.MS_NetGaugeLosses = " & CStr(GetConvergValue(dt6.Rows(0)("NetLoss")))
                    query += " , ScenariosINFO.MS_NetGaugeFlow = " & CStr(GetConvergValue(dt6.Rows(0)("NetGaugeCalFlow")))
                End If

            End If

            ' Only the row of the current run ID is updated.
            query += " WHERE (((ScenariosINFO.RunID)=" & CStr(m_Prefs.runID) & "));"

            m_db.ExecuteQuery(query, False)
            m_Prefs.UpdateDBRunInfo()

            ' If the run row is missing, Rows(0) throws. The catch below then sets m_QuerySucceeded
            ' to 0 and an empty log is returned.
            Dim resultDT = m_db.GetTableFromDB("SELECT * FROM ScenariosINFO WHERE (((ScenariosINFO.Scenario)='" & EscapeSqlText(m_Prefs.m_ScnName) & "') AND ((ScenariosINFO.RunID)=" & CStr(m_Prefs.runID) & "))", "ScenariosINFO")
            logmsg = "Max. Retflow Difference:" & vbTab & resultDT.Rows(0)("MaxOfdiff") & vbCrLf
            logmsg += "Min. Retflow Difference:" & vbTab & resultDT.Rows(0)("MinOfdiff") & vbCrLf
            logmsg += "Avg. Retflow Difference:" & vbTab & resultDT.Rows(0)("AvgOfdiff") & vbCrLf
            logmsg += "Avg. Depletion Flow Convergence:" & vbTab & resultDT.Rows(0)("DepletionConvgAvg") & vbCrLf
            logmsg += "Max. Depletion Flow Convergence:" & vbTab & resultDT.Rows(0)("DepletionConvgMax") & vbCrLf
            logmsg += "System wide DEM Shortages:" & vbTab & resultDT.Rows(0)("TotDemShortage") & vbCrLf
            logmsg += "MODFLOW To MODSIM Flow Convergence - Max:" & vbTab & resultDT.Rows(0)("MaxMSMF_FlowConvg") & vbCrLf
            logmsg += "MODFLOW To MODSIM Flow Convergence - Avg:" & vbTab & resultDT.Rows(0)("AvgMSMF_FlowConvg") & vbCrLf
            logmsg += "MODFLOW To MODSIM Flow Converg with Prev - Max:" & vbTab & resultDT.Rows(0)("MaxMSMF_FlowConvg_Prev") & vbCrLf
            logmsg += "MODFLOW To MODSIM Flow Converg with Prev - Avg:" & vbTab & resultDT.Rows(0)("AvgMSMF_FlowConvg_Prev") & vbCrLf

            logmsg += "MODSIM Net Calibrated Gains:" & vbTab & resultDT.Rows(0)("MS_NetGaugeGains") & vbCrLf
            logmsg += "MODSIM Net Calibrated Losses:" & vbTab & resultDT.Rows(0)("MS_NetGaugeLosses") & vbCrLf
            logmsg += "MODSIM Net Calibrated Gains&Losses:" & vbTab & resultDT.Rows(0)("MS_NetGaugeFlow") & vbCrLf
            m_QuerySucceeded = 1

        Catch ex As Exception
            m_QuerySucceeded = 0

        End Try
        Return logmsg

    End Function

    ''' <summary>
    ''' Returns 9999 for a database Null and the value as Single otherwise; 9999 marks a missing
    ''' measure both in ScenariosINFO and in the convergence test.
    ''' </summary>
    Private Function GetConvergValue(ByVal value) As Single
        Dim convValue As Single = 9999
        If Not IsDBNull(value) Then convValue = CSng(value)
        Return convValue

    End Function

    ''' <summary>
    ''' Replaces a saved query: DROP fails when the name is absent and that error is ignored, then
    ''' CREATE PROC stores the SQL under the name. A query that reads another saved query must be
    ''' created after it.
    ''' </summary>
    Public Shared Sub CreateUpdateQueryinDB(ByVal m_db As MyDBUtils, ByVal query As String, ByVal queryName As String)

        Try
            m_db.ExecuteQuery("DROP PROC " & queryName, True)

        Catch ex As Exception

        End Try

        m_db.ExecuteQuery("CREATE PROC " & queryName & " AS " & query, False)


    End Sub

    Private Sub ExeWaterBalance()


    End Sub
    ''' <summary>
    ''' Brings MODFLOW return flows into the active network file through a temporary iteration-mode
    ''' dialog. RTOUPUTSTEP and the scenario dialog's cost option are copied in first, then the two
    ''' models' flow files are read one after the other and the dialog is closed.
    ''' </summary>
    Private Sub MODFLOWToMODSIM()

        Dim m_MODFLOW As New MODFLOWGUI2(m_Prefs, True)
        AddHandler m_MODFLOW.onMessageOUT, AddressOf OnMessage
        m_MODFLOW.GW_ITERATIONREADY = True
        m_MODFLOW.MODSIMOutputDS = Me.RTOUPUTSTEP
        m_MODFLOW.TextBoxMODSIMFile.Text = m_ActiveMODSIMFile
        m_MODFLOW.transfWRZeroCost = Me.m_WRScngui.WRCostOption

        Me.OnMessage("Reading Mason MODFLOW Flow File ...")
        m_MODFLOW.GW_RETFLOWITERATION("Mason")

        Me.OnMessage("Reading Smith MODFLOW Flow File ...")
        m_MODFLOW.GW_RETFLOWITERATION("Smith")
        m_MODFLOW.Close()

    End Sub

    ''' <summary>
    ''' Clears the model-output pane on the UI thread; ButtonSimulate_Click calls it before a new
    ''' run.
    ''' </summary>
    Private Sub ClearMsg()

        If Me.RichTextBoxModelOut.InvokeRequired Then
            Dim d As New HandleClearMsg(AddressOf ClearRichTextBoxModelOut)
            Me.Invoke(d)
        Else
            ClearRichTextBoxModelOut()
        End If
    End Sub

    Private Sub ClearRichTextBoxModelOut()
        Me.RichTextBoxModelOut.Text = ""


    End Sub

    ''' <summary>
    ''' Handler for the message events of all the dialogs and of m_Prefs, so it may be raised from
    ''' the worker or the groundwater threads; Invoke runs AddMessage on the UI thread and waits for
    ''' it.
    ''' </summary>
    Private Sub OnMessage(ByVal Message As String)

        If Me.RichTextBoxMsgs.InvokeRequired Then
            Dim d As New HandleMessage(AddressOf AddMessage)
            Me.Invoke(d, New Object() {Message})
        Else
            AddMessage(Message)
        End If
    End Sub

    ''' <summary>
    ''' Refresh repaints at once, so each message shows as soon as it is added.
    ''' </summary>
    Private Sub AddMessage(ByVal Message As String)
        Me.RichTextBoxMsgs.AppendText(Message + vbCrLf)
        Me.RichTextBoxMsgs.Select()
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Same marshalling as OnMessage, but for the network dialog's output pane.
    ''' </summary>
    Private Sub OnMessageMODELOut(ByVal Message As String)

        If Me.RichTextBoxModelOut.InvokeRequired Then
            Dim d As New HandleMessageModel(AddressOf AddMessageModel)
            Me.Invoke(d, New Object() {Message})
        Else
            AddMessageModel(Message)
        End If
    End Sub

    Private Sub AddMessageModel(ByVal Message As String)
        Me.RichTextBoxModelOut.AppendText(Message + vbCrLf)
        Me.RichTextBoxModelOut.Select()

        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Sets the bold font without marshalling, so it may only be called on the UI thread.
    ''' </summary>
    Private Sub setActiveStep(ByRef node As TreeNode)
        node.NodeFont = New System.Drawing.Font(Me.TreeViewIterSteps.Font.Name, TreeViewIterSteps.Font.Size, FontStyle.Bold, Me.TreeViewIterSteps.Font.Unit, Me.TreeViewIterSteps.Font.GdiCharSet)

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Dim f_hrubalance As New HRUBalanceGUI(m_Prefs, Me.m_Prefs.m_ScnName, False)
        f_hrubalance.ShowDialog()

    End Sub

    Private Sub SystemEvents_UserPreferenceChanging(ByVal sender As Object, ByVal e As Microsoft.Win32.UserPreferenceChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Shows the splash for 2.5 s before the controls are built, blocking the UI thread meanwhile.
    ''' The first four root nodes of the step tree are expanded, so the tree must hold at least
    ''' four. m_Prefs must exist before PrepareController, which reads it, and the menu handler is
    ''' attached by hand here.
    ''' </summary>
    Public Sub New()
        AddHandler Microsoft.Win32.SystemEvents.UserPreferenceChanged, AddressOf SystemEvents_UserPreferenceChanging

        Dim splasho As New SplashScreenAbout(False)
        splasho.Show()
        splasho.Update()

        System.Threading.Thread.Sleep(2500)
        splasho.Close()
        InitializeComponent()

        Me.TreeViewIterSteps.Nodes(0).ExpandAll()
        Me.TreeViewIterSteps.Nodes(1).ExpandAll()
        Me.TreeViewIterSteps.Nodes(2).ExpandAll()
        Me.TreeViewIterSteps.Nodes(3).ExpandAll()
        m_Prefs = New ALVEROPreferences(False)
        AddHandler m_Prefs.msgOut, AddressOf OnMessage

        PrepareController()

        AddHandler MODFLOWOutputToolStripMenuItem.Click, AddressOf MODFLOWOutputToolStripMenuItem_Click
    End Sub

    ''' <summary>
    ''' Sets the title, reloads the scenario list and the convergence grid; also called after the
    ''' preferences dialog closes.
    ''' </summary>
    Private Sub PrepareController()

        Try

            Me.Text = "Walker Basin ALVERO Model and Scenario Controller - " & m_Prefs.m_WorkSpace

            GetScenariosInfo()

            Dim RegKey As Microsoft.Win32.RegistryKey

            Dim isScenarioChanged As Boolean

            ' The flag is saved before the combo box selects the scenario, whose change event
            ' switches the scenario in m_Prefs, and written back afterwards, so it keeps its value
            ' through this refresh.
            isScenarioChanged = m_Prefs.GetScenarioChangedWR()

            Me.ComboBoxScenarioName.SelectedIndex = Me.ComboBoxScenarioName.FindStringExact(m_Prefs.m_ScnName)
            UpdateConvgTbl()

            Me.TabControlConverg.SelectTab(Me.TabPage1)

            ' CreateSubKey opens the key or creates it when absent; closing it straight away means
            ' this only makes sure the key exists.
            RegKey = Registry.CurrentUser.CreateSubKey("WalkerPreferences")
            RegKey.Close()
            m_Prefs.SetScenarioChangedWR(isScenarioChanged)


        Catch ex As Exception
            Me.OnMessage(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' When the scenario database file is missing, the preferences dialog is shown first so it can
    ''' be set before the scenario list is read.
    ''' </summary>
    Private Sub GetScenariosInfo()

        ButtonSimulate.Enabled = True
        If Not File.Exists(m_Prefs.m_ScnDB) Then
            m_Prefs.ShowDialog()
        End If

        Me.ComboBoxScenarioName.Items.Clear()
        Dim item As String

        For Each item In m_Prefs.scenariosList
            Me.ComboBoxScenarioName.Items.Add(item)
        Next

        ' Without run info the label keeps its previous text.
        Try
            Me.LabelIterCount.Text = "Last Run -> " & "Type: " & m_Prefs.GetScenarioRunInfoRow("RunType") & " - Index (: " & m_Prefs.GetScenarioRunInfoRow("RunIndex") & ") - RunID: " & m_Prefs.GetScenarioRunInfoRow("RunID")
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Only flags the reset; SimulateIteration writes RunIndex 0 at the start of its next pass.
    ''' </summary>
    Private Sub ButtonResetIter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonResetIter.Click
        m_Prefs.resetRunIndex = True
        Me.LabelIterCount.Text = "Next Run Index: 0"
    End Sub

    Private Sub SplitContainer1_SplitterMoved(ByVal sender As System.Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SplitContainer1.SplitterMoved

    End Sub

    Private Sub ButtonWRScen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonWRScen.Click

        Me.m_WRScngui = New WRScenarios(m_Prefs, False)
        AddHandler m_WRScngui.onMessageOUT, AddressOf OnMessage
        m_WRScngui.Show()
        m_WRScngui.loadScenarioWRInfo()

        m_WRScngui.TextBoxScenarioName.Text = m_Prefs.m_ScnName
        m_WRScngui.Visible = False
        m_WRScngui.ShowDialog()

    End Sub

    Private Sub TextBoxScenarioName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Builds comparison data in the scenario-analysis database between this scenario's output and
    ''' the calibration output: link flux changes, fast-response changes, demand shortages, and
    ''' modelled against measured diversions for both runs. Results are saved queries and tables
    ''' that are replaced on every call.
    ''' </summary>
    Private Sub ScenarioAnalysis(ByVal currentFile As String, ByVal calibrationFile As String)
        Me.OnMessage("Performing Scenario Analysis...")
        Dim fileName As String = m_Prefs.GetGeneralInfoRow("Scenario Analysis DB")
        Dim m_ScenarioAnalysisDB As New MyDBUtils(fileName, False)

        ' NetLinkFluxCAL and NetLinkFluxSCEN take NetFlux_MF of links whose names start with 34,
        ' from the calibration and scenario outputs; NetLinkFluxDelta subtracts them per link and
        ' time step.
        Dim query = "SELECT LinksOutput.TSIndex, LinksInfo.LName, LinksOutput.[NetFlux_MF] AS NetFluxCAL"
        query += " FROM (SELECT * FROM LinksInfo IN '" + calibrationFile + "')  AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + calibrationFile + "')  AS LinksOutput ON LinksInfo.LNumber = LinksOutput.LNumber"
        query += " WHERE (((LinksInfo.LName) Like '34%'))"
        query += " ORDER BY LinksOutput.TSIndex;"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "NetLinkFluxCAL")

        query = " SELECT LinksOutput.TSIndex, LinksInfo.LName, LinksOutput.[NetFlux_MF] AS NetFluxSCEN"
        query += " FROM (SELECT * FROM LinksInfo IN '" + currentFile + "')  AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "')  AS LinksOutput ON LinksInfo.LNumber = LinksOutput.LNumber"
        query += " WHERE (((LinksInfo.LName) Like '34%'))"
        query += " ORDER BY LinksOutput.TSIndex;"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "NetLinkFluxSCEN")

        query = " SELECT NetLinkFluxCAL.TSIndex, NetLinkFluxCAL.Lname, Sum([NetFluxSCEN]-[NetFluxCAL]) AS [DeltaFlux(Scen-Cal)]"
        query += " FROM NetLinkFluxCAL INNER JOIN NetLinkFluxSCEN ON (NetLinkFluxCAL.TSIndex = NetLinkFluxSCEN.TSIndex) AND (NetLinkFluxCAL.LName = NetLinkFluxSCEN.LName)"
        query += " GROUP BY NetLinkFluxCAL.TSIndex, NetLinkFluxCAL.Lname;"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "NetLinkFluxDelta")

        ' The sign is flipped: scenario 5 against calibration 8 gives -3, and a loss change of 3.
        ' Only links listed in QLinkWH, a table of the analysis database, are kept.
        query = " SELECT TimeSteps.TSDate, Year([TSDate]) AS [Year], [DeltaFlux(Scen-Cal)]*-1 AS DeltaTransLosses"
        query += " FROM (NetLinkFluxDelta INNER JOIN (SELECT * FROM TimeSteps IN '" + currentFile + "')  AS TimeSteps ON NetLinkFluxDelta.TSIndex = TimeSteps.TSIndex) INNER JOIN QLinkWH ON NetLinkFluxDelta.Lname = QLinkWH.QlinkWH;"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "NetLinkTransLossesDelta")


        'Fast responses
        query = " SELECT NON_STOROutput.TSIndex, NodesInfo.NName, NON_STOROutput.NNo, NON_STOROutput.Inflow"
        query += " FROM (SELECT * FROM NodesInfo IN '" + currentFile + "') AS NodesInfo INNER JOIN (SELECT * FROM NON_STOROutput IN '" + currentFile + "') AS NON_STOROutput ON"
        query += " NodesInfo.NNumber = NON_STOROutput.NNo"
        ' [_] makes the underscore literal, so only node names beginning with FR_ match.
        query += " WHERE (((NodesInfo.NName) Like 'FR[_]%'));"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "FastResponseSCEN")

        query = " SELECT NON_STOROutput.TSIndex, NodesInfo.NName, NON_STOROutput.NNo, NON_STOROutput.Inflow"
        query += " FROM (SELECT * FROM NodesInfo IN '" + calibrationFile + "') AS NodesInfo INNER JOIN (SELECT * FROM NON_STOROutput IN '" + calibrationFile + "') AS NON_STOROutput ON"
        query += " NodesInfo.NNumber = NON_STOROutput.NNo"
        query += " WHERE (((NodesInfo.NName) Like 'FR[_]%'));"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "FastResponseCAL")

        query = " SELECT FastResponseCAL.TSIndex, FastResponseCAL.NName, FastResponseCAL.Inflow AS FR_CAL, FastResponseSCEN.Inflow AS FR_SCEN, [FR_SCEN]-[FR_CAL] AS FR_Delta"
        query += " FROM FastResponseSCEN INNER JOIN FastResponseCAL ON (FastResponseSCEN.TSIndex = FastResponseCAL.TSIndex) AND (FastResponseSCEN.NName = FastResponseCAL.NName);"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "FastResponseDelta")

        ' Demand shortages above zero, leaving out nodes whose names begin with WF_, EF_ or wrid_.
        query = " SELECT NodesInfo.NType, TimeSteps.TSDate, NodesInfo.NName, DEMOutput.Shortage"
        query += " FROM (SELECT * FROM TimeSteps IN '" + currentFile + "') AS TimeSteps"
        query += " INNER JOIN ((SELECT * FROM DEMOutput IN '" + currentFile + "') AS DEMOutput"
        query += " INNER JOIN (SELECT * FROM NodesInfo IN '" + currentFile + "') AS NodesInfo"
        query += " ON DEMOutput.NNo = NodesInfo.NNumber) ON TimeSteps.TSIndex = DEMOutput.TSIndex"
        query += " WHERE (((NodesInfo.NType)='Demand') AND ((NodesInfo.NName) Not Like 'WF[_]%' And (NodesInfo.NName) Not Like 'EF[_]%' And (NodesInfo.NName) Not Like 'wrid[_]%') AND ((DEMOutput.Shortage)>0));"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "DemandShortageScenario")

        Dim ObstaDBFile As String = m_Prefs.GetGeneralInfoRow("ObservedData DB File")

        ' Measured diversions of type ID below 4 go into two tables through the same query. SELECT
        ' INTO fails on an existing table, so each target is deleted first.
        query = " SELECT TIMESERIES.FEATUREID, TIMESERIES.TSVALUE AS SumOfFlowMEAS, TIMESERIES.TSDATETIME, Year([TSDATETIME]) AS [Year], TSTYPEINFO.DataType INTO DiversionMEASURED"
        query += " FROM (SELECT * FROM TIMESERIES IN '" + ObstaDBFile + "') AS TIMESERIES"
        query += " INNER JOIN (SELECT * FROM TSTYPEINFO IN '" + ObstaDBFile + "') AS TSTYPEINFO"
        query += " ON TIMESERIES.TSTYPEID = TSTYPEINFO.TSTypeID"
        query += " WHERE(((TSTYPEINFO.TSTypeID) < 4))"
        query += " ORDER BY TIMESERIES.FEATUREID, TIMESERIES.TSDATETIME;"

        m_ScenarioAnalysisDB.DeleteExistingTables("DiversionMEASURED")
        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        query = " SELECT TIMESERIES.FEATUREID, TIMESERIES.TSVALUE AS SumOfFlowMEAS, TIMESERIES.TSDATETIME, Year([TSDATETIME]) AS [Year], TSTYPEINFO.DataType INTO DiversionMEASUREDcal"
        query += " FROM (SELECT * FROM TIMESERIES IN '" + ObstaDBFile + "') AS TIMESERIES"
        query += " INNER JOIN (SELECT * FROM TSTYPEINFO IN '" + ObstaDBFile + "') AS TSTYPEINFO"
        query += " ON TIMESERIES.TSTYPEID = TSTYPEINFO.TSTypeID"
        query += " WHERE(((TSTYPEINFO.TSTypeID) < 4))"
        query += " ORDER BY TIMESERIES.FEATUREID, TIMESERIES.TSDATETIME;"

        m_ScenarioAnalysisDB.DeleteExistingTables("DiversionMEASUREDcal")
        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        'Diversion Scen
        query = " SELECT NodesInfo.NName, 'Decree' AS WID, TimeSteps.TSDate, Month([TSDate]) AS [Month], Year([TSDate]) AS [Year], Sum(LinksOutput.Flow) AS SumOfFlow INTO DiversionMODSIM"
        query += " FROM (SELECT * FROM NodesInfo IN '" + currentFile + "')  AS NodesInfo INNER JOIN ((SELECT * FROM TimeSteps IN '" + currentFile + "')  AS TimeSteps "
        query += " INNER JOIN ((SELECT * FROM LinksInfo IN '" + currentFile + "')  AS LinksInfo "
        query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "')  AS LinksOutput "
        query += " ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex) ON NodesInfo.NNumber = LinksInfo.ToNode"
        query += " WHERE (((LinksInfo.LName) Like 'D:%'))"
        query += " GROUP BY NodesInfo.NName, 'Decree', TimeSteps.TSDate, Month([TSDate]), Year([TSDate]);"
        m_ScenarioAnalysisDB.DeleteExistingTables("DiversionMODSIM")
        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        query = "INSERT INTO DiversionMODSIM ( NName, WID, TSDate, [Month], [Year], SumOfFlow )"
        query += " SELECT NodesInfo.NName, 'Flood' AS WID, TimeSteps.TSDate, Month([TSDate]) AS [Month], Year([TSDate]) AS [Year], Sum(LinksOutput.Flow) AS SumOfFlow"
        query += " FROM (SELECT * FROM NodesInfo IN '" + currentFile + "')  AS NodesInfo INNER JOIN ((SELECT * FROM TimeSteps IN '" + currentFile + "')  AS TimeSteps"
        query += "  INNER JOIN ((SELECT * FROM LinksInfo IN '" + currentFile + "')  AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "')  AS LinksOutput"
        query += "  ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex) ON NodesInfo.NNumber = LinksInfo.ToNode"
        query += " WHERE (((LinksInfo.LName) Like 'F:%'))"
        query += " GROUP BY NodesInfo.NName, 'Flood', TimeSteps.TSDate, Month([TSDate]), Year([TSDate]);"
        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        query = "INSERT INTO DiversionMODSIM ( NName, WID, TSDate, [Month], [Year], SumOfFlow )"
        query += " SELECT NodesInfo.NName, 'Storage' AS WID, TimeSteps.TSDate, Month([TSDate]) AS [Month], Year([TSDate]) AS [Year], Sum(LinksOutput.Flow) AS SumOfFlow"
        query += " FROM (SELECT * FROM NodesInfo IN '" + currentFile + "')  AS NodesInfo INNER JOIN ((SELECT * FROM TimeSteps IN '" + currentFile + "')  AS TimeSteps"
        query += "  INNER JOIN ((SELECT * FROM LinksInfo IN '" + currentFile + "')  AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "')  AS LinksOutput"
        query += "  ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex) ON NodesInfo.NNumber = LinksInfo.ToNode"
        query += " WHERE (((LinksInfo.LName) Like 'S:%'))"
        query += " GROUP BY NodesInfo.NName, 'Storage', TimeSteps.TSDate, Month([TSDate]), Year([TSDate]);"

        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        'Diversion Cal
        query = " SELECT NodesInfo.NName, 'Decree' AS WID, TimeSteps.TSDate, Month([TSDate]) AS [Month], Year([TSDate]) AS [Year], Sum(LinksOutput.Flow) AS SumOfFlow INTO DiversionMODSIMcal"
        query += " FROM (SELECT * FROM NodesInfo IN '" + calibrationFile + "')  AS NodesInfo INNER JOIN ((SELECT * FROM TimeSteps IN '" + calibrationFile + "')  AS TimeSteps "
        query += " INNER JOIN ((SELECT * FROM LinksInfo IN '" + calibrationFile + "')  AS LinksInfo "
        query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + calibrationFile + "')  AS LinksOutput "
        query += " ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex) ON NodesInfo.NNumber = LinksInfo.ToNode"
        query += " WHERE (((LinksInfo.LName) Like 'D:%'))"
        query += " GROUP BY NodesInfo.NName, 'Decree', TimeSteps.TSDate, Month([TSDate]), Year([TSDate]);"
        m_ScenarioAnalysisDB.DeleteExistingTables("DiversionMODSIMcal")
        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        query = "INSERT INTO DiversionMODSIMcal ( NName, WID, TSDate, [Month], [Year], SumOfFlow )"
        query += " SELECT NodesInfo.NName, 'Flood' AS WID, TimeSteps.TSDate, Month([TSDate]) AS [Month], Year([TSDate]) AS [Year], Sum(LinksOutput.Flow) AS SumOfFlow"
        query += " FROM (SELECT * FROM NodesInfo IN '" + calibrationFile + "')  AS NodesInfo INNER JOIN ((SELECT * FROM TimeSteps IN '" + calibrationFile + "')  AS TimeSteps"
        query += "  INNER JOIN ((SELECT * FROM LinksInfo IN '" + calibrationFile + "')  AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + calibrationFile + "')  AS LinksOutput"
        query += "  ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex) ON NodesInfo.NNumber = LinksInfo.ToNode"
        query += " WHERE (((LinksInfo.LName) Like 'F:%'))"
        query += " GROUP BY NodesInfo.NName, 'Flood', TimeSteps.TSDate, Month([TSDate]), Year([TSDate]);"
        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        query = "INSERT INTO DiversionMODSIMcal ( NName, WID, TSDate, [Month], [Year], SumOfFlow )"
        query += " SELECT NodesInfo.NName, 'Storage' AS WID, TimeSteps.TSDate, Month([TSDate]) AS [Month], Year([TSDate]) AS [Year], Sum(LinksOutput.Flow) AS SumOfFlow"
        query += " FROM (SELECT * FROM NodesInfo IN '" + calibrationFile + "')  AS NodesInfo INNER JOIN ((SELECT * FROM TimeSteps IN '" + calibrationFile + "')  AS TimeSteps"
        query += "  INNER JOIN ((SELECT * FROM LinksInfo IN '" + calibrationFile + "')  AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + calibrationFile + "')  AS LinksOutput"
        query += "  ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex) ON NodesInfo.NNumber = LinksInfo.ToNode"
        query += " WHERE (((LinksInfo.LName) Like 'S:%'))"
        query += " GROUP BY NodesInfo.NName, 'Storage', TimeSteps.TSDate, Month([TSDate]), Year([TSDate]);"

        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        ' Renames one feature ID in the scenario copy of the measured data only; the cal copy
        ' keeps the ID it was loaded with.
        query = "UPDATE DiversionMEASURED SET DiversionMEASURED.FEATUREID = 'WR_Transfer'"
        query += " WHERE (((DiversionMEASURED.FEATUREID)='West_Hyland'));"
        m_ScenarioAnalysisDB.ExecuteQuery(query, False)

        ' Matches measured and modelled rows on feature and node name, date, and data type and
        ' WID; Difference is modelled minus measured.
        query = "SELECT DiversionMODSIM.NName, DiversionMODSIM.TSDate, DiversionMODSIM.WID, DiversionMODSIM.SumOfFlow AS MODSIM, DiversionMEASURED.SumOfFlowMEAS AS MEASURED, [MODSIM]-[MEASURED] AS Difference"
        query += " FROM DiversionMEASURED INNER JOIN DiversionMODSIM ON (DiversionMEASURED.FEATUREID = DiversionMODSIM.NName) AND (DiversionMEASURED.TSDATETIME = DiversionMODSIM.TSDate) AND (DiversionMEASURED.DataType = DiversionMODSIM.WID);"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "TimeSeriesComparison")

        query = "SELECT DiversionMODSIMcal.NName, DiversionMODSIMcal.TSDate, DiversionMODSIMcal.WID, DiversionMODSIMcal.SumOfFlow AS MODSIM, DiversionMEASUREDcal.SumOfFlowMEAS AS MEASURED, [MODSIM]-[MEASURED] AS Difference"
        query += " FROM DiversionMEASUREDcal INNER JOIN DiversionMODSIMcal ON (DiversionMEASUREDcal.FEATUREID = DiversionMODSIMcal.NName) AND (DiversionMEASUREDcal.TSDATETIME = DiversionMODSIMcal.TSDate) AND (DiversionMEASUREDcal.DataType = DiversionMODSIMcal.WID);"
        CreateUpdateQueryinDB(m_ScenarioAnalysisDB, query, "TimeSeriesComparisoncal")

        Me.OnMessage("Finished Scenario Analysis Processing...")

    End Sub

    Private Sub AnalysisButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AnalysisButton.Click


    End Sub

    ''' <summary>
    ''' Creates an empty Jet 4.0 database file at the path through ADOX; a COMException returns
    ''' False, and other exceptions propagate.
    ''' </summary>
    Public Shared Function CreateAccessDatabase(ByVal DatabaseFullPath As String) As Boolean
        Dim newCatalog As New Catalog()
        Try
            Dim cnString As [String] = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DatabaseFullPath
            newCatalog.Create(cnString)
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Return False
        Finally
            newCatalog = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The new scenario is built from the one chosen in the dialog, the list reloaded, and the new
    ''' one selected, which switches m_Prefs to it through the change event. CopyMODFLOWBaseFiles
    ''' then derives its folders from the new scenario name. The reset flag is set even when the
    ''' dialog is cancelled.
    ''' </summary>
    Private Sub ButtonNewScn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonNewScn.Click

        Dim NewScnDlg As New NewScenarioDlg(m_Prefs.scenariosList)
        NewScnDlg.ShowDialog()

        If NewScnDlg.DialogResult = DialogResult.OK Then

            m_Prefs.CreateScenarioinDB(NewScnDlg.TextBoxNewScenario.Text, NewScnDlg.ComboBoxScenarios.Text)
            GetScenariosInfo()
            Me.ComboBoxScenarioName.SelectedIndex = Me.ComboBoxScenarioName.FindStringExact(NewScnDlg.TextBoxNewScenario.Text)
            CopyMODFLOWBaseFiles()

        End If
        m_Prefs.resetRunIndex = True

    End Sub

    Private Sub CopyMODFLOWBaseFiles()

        Me.OnMessage("     Copying to: " + m_Prefs.MODFLOWWorkSpace + "  ...")

        ' The source swaps the scenario name for BaseFiles, e.g. D:\W\Scn2\MF gives
        ' D:\W\BaseFiles\MF; an existing destination makes CopyDirectory ask first.
        If CopyDirectory(m_Prefs.MODFLOWWorkSpace.Replace(m_Prefs.m_ScnName, "BaseFiles"), m_Prefs.MODFLOWWorkSpace) Then
            Me.OnMessage("     Successfully copied MODFLOW directory")
        Else
            Me.OnMessage("  **** ERROR *****   Failed copying MODFLOW directory")
        End If


    End Sub

    Private Sub PreferencesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreferencesToolStripMenuItem.Click

        ' The dialog may change the workspace, so the form's scenario data is reloaded after it
        ' closes.
        m_Prefs.ShowDialog()
        PrepareController()
    End Sub

    Private Sub ComboBoxScenarioName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxScenarioName.SelectedIndexChanged

        m_Prefs.ChangeSelectedScenario(Me.ComboBoxScenarioName.Text)
        UpdateConvgTbl()
        ' Read-only scenarios can be neither simulated nor reset.
        If m_Prefs.GetScenarioInfoRow("ReadOnly") Then
            ButtonSimulate.Enabled = False
            ButtonResetIter.Enabled = False
            Me.OnMessage("Scenario: " & Me.ComboBoxScenarioName.Text & " is Read-Only!!!")

        Else
            ButtonSimulate.Enabled = True
            ButtonResetIter.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Shows hours, minutes and seconds of the whole-run stopwatch, e.g. 3725 s as 01:02:05. Once
    ''' the worker has cleared simulationInProgress, it re-enables the controls, restores the screen
    ''' saver and stops the timer.
    ''' </summary>
    Private Sub Timer_Tick() Handles processTimer.Tick
        If Not stpWtchTot2 Is Nothing Then

            Dim tspCounter As System.TimeSpan = stpWtchTot2.Elapsed
            Dim strTotTime As String = _
                String.Format("{0:00}:{1:00}:{2:00}", _
                            tspCounter.Hours, tspCounter.Minutes, _
                             tspCounter.Seconds)

            UpdateStatusBar("Elapsed  = " + strTotTime)
            If Not simulationInProgress Then
                ButtonSimulate.Enabled = True
                Me.ComboBoxScenarioName.Enabled = True
                Me.ButtonNewScn.Enabled = True
                Me.ToolStripStatusLabelStatus.Text = " Done."
                Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "1")
                processTimer.Stop()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Marshals the elapsed-time text to the status label when called from another thread.
    ''' </summary>
    Private Sub UpdateStatusBar(ByVal Message As String)

        'Invoke Status Label
        If Me.StatusStrip1.InvokeRequired Then
            Dim d As New HandleStatusUpdate(AddressOf UpdateElapsed)
            Me.Invoke(d, New Object() {Message})
        Else
            UpdateElapsed(Message)
        End If
    End Sub
    Private Sub UpdateElapsed(ByVal msg As String)
        Me.ToolStripStatusLabelElapsed.Text = msg
    End Sub

    ''' <summary>
    ''' Aborts the worker if one was ever started and restores the screen saver; errors while
    ''' closing are ignored, so the form still closes.
    ''' </summary>
    Private Sub Controller_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If Not thrMyThread Is Nothing Then
                thrMyThread.Abort()
                MessageBox.Show("Simulation thread aborted")
                Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "1")

            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Controller_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize

        ' Puts the splitter back at 98 pixels on every resize.
        SplitContainer1.SplitterDistance = 98

    End Sub

    ''' <summary>
    ''' The dialog's Generate button closes it with OK, and the debug database is then built.
    ''' </summary>
    Private Sub MODFLOWOutputToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        m_MODFLOWOut = New MODFLOWOutput(m_Prefs)
        AddHandler m_MODFLOWOut.MsgOut, AddressOf OnMessage
        If m_MODFLOWOut.ShowDialog() = DialogResult.OK Then m_MODFLOWOut.GenerateMODFLOWDebug()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' Blocks the UI thread for 10 s while the About splash is shown.
        Dim splasho As New SplashScreenAbout(True)
        splasho.Show()
        splasho.Update()

        System.Threading.Thread.Sleep(10000)
        splasho.Close()


    End Sub
End Class
