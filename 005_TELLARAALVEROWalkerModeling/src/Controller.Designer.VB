<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Controller
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Enable Sub-HRUs")
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("WR Scenarios")
        Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Import Time Series")
        Dim TreeNode4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Flood Diversion ")
        Dim TreeNode5 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Water Rights")
        Dim TreeNode6 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("MODSIM Net Preparation", New System.Windows.Forms.TreeNode() {TreeNode1, TreeNode2, TreeNode3, TreeNode4, TreeNode5})
        Dim TreeNode7 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Import MODFLOW Return Flows")
        Dim TreeNode8 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Import Fast Returns")
        Dim TreeNode9 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Execute MODSIM")
        Dim TreeNode10 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Import MODFLOW to MODSIM Output")
        Dim TreeNode11 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("MODSIM - Surf.Water Simulation", New System.Windows.Forms.TreeNode() {TreeNode7, TreeNode8, TreeNode9, TreeNode10})
        Dim TreeNode12 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Execute Water Balance (Recharge&Well)")
        Dim TreeNode13 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Build SFR File")
        Dim TreeNode14 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("HRU Water Balance", New System.Windows.Forms.TreeNode() {TreeNode12, TreeNode13})
        Dim TreeNode15 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Execute Mason Model")
        Dim TreeNode16 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Execute Smith Model")
        Dim TreeNode17 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Groundwater Modeling", New System.Windows.Forms.TreeNode() {TreeNode15, TreeNode16})
        Dim TreeNode18 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Perform Convergence Check")
        Me.ButtonSimulate = New System.Windows.Forms.Button
        Me.MODSIMRUN = New System.Windows.Forms.Button
        Me.MODFLOW = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.Button2 = New System.Windows.Forms.Button
        Me.AnalysisButton = New System.Windows.Forms.Button
        Me.MODFLOWRUN = New System.Windows.Forms.Button
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.CheckBoxAnalysis = New System.Windows.Forms.CheckBox
        Me.ButtonWRScen = New System.Windows.Forms.Button
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.ButtonNewScn = New System.Windows.Forms.Button
        Me.ComboBoxScenarioName = New System.Windows.Forms.ComboBox
        Me.LabelIterCount = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.TabControlConverg = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.RadioButtonIterConverge = New System.Windows.Forms.RadioButton
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.TextBoxConverg = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.TabPageConvgTbl = New System.Windows.Forms.TabPage
        Me.DataGridViewConverg = New System.Windows.Forms.DataGridView
        Me.Label3 = New System.Windows.Forms.Label
        Me.ButtonResetIter = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.TreeViewIterSteps = New System.Windows.Forms.TreeView
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer
        Me.RichTextBoxMsgs = New System.Windows.Forms.RichTextBox
        Me.LabelModelOut = New System.Windows.Forms.Label
        Me.RichTextBoxModelOut = New System.Windows.Forms.RichTextBox
        Me.MenuStrip2 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PreferencesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AnalysisToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MODFLOWOutputToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLabelStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabelElapsed = New System.Windows.Forms.ToolStripStatusLabel
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabControlConverg.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPageConvgTbl.SuspendLayout()
        CType(Me.DataGridViewConverg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.MenuStrip2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonSimulate
        '
        Me.ButtonSimulate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonSimulate.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.ButtonSimulate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonSimulate.ForeColor = System.Drawing.SystemColors.Desktop
        Me.ButtonSimulate.Location = New System.Drawing.Point(240, 575)
        Me.ButtonSimulate.Name = "ButtonSimulate"
        Me.ButtonSimulate.Size = New System.Drawing.Size(78, 23)
        Me.ButtonSimulate.TabIndex = 1
        Me.ButtonSimulate.Text = "Execute"
        Me.ButtonSimulate.UseVisualStyleBackColor = False
        '
        'MODSIMRUN
        '
        Me.MODSIMRUN.Location = New System.Drawing.Point(6, 30)
        Me.MODSIMRUN.Name = "MODSIMRUN"
        Me.MODSIMRUN.Size = New System.Drawing.Size(78, 23)
        Me.MODSIMRUN.TabIndex = 2
        Me.MODSIMRUN.Text = "MODSIM"
        Me.MODSIMRUN.UseVisualStyleBackColor = True
        '
        'MODFLOW
        '
        Me.MODFLOW.Location = New System.Drawing.Point(24, 86)
        Me.MODFLOW.Name = "MODFLOW"
        Me.MODFLOW.Size = New System.Drawing.Size(75, 23)
        Me.MODFLOW.TabIndex = 0
        Me.MODFLOW.Text = "MODFLOW"
        Me.MODFLOW.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Navy
        Me.Label5.Location = New System.Drawing.Point(3, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(90, 19)
        Me.Label5.TabIndex = 22
        Me.Label5.Text = "MODULES"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(6, 59)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(78, 23)
        Me.Button2.TabIndex = 23
        Me.Button2.Text = "Water Bal."
        Me.Button2.UseVisualStyleBackColor = True
        '
        'AnalysisButton
        '
        Me.AnalysisButton.Location = New System.Drawing.Point(6, 406)
        Me.AnalysisButton.Name = "AnalysisButton"
        Me.AnalysisButton.Size = New System.Drawing.Size(78, 23)
        Me.AnalysisButton.TabIndex = 24
        Me.AnalysisButton.Text = "Analysis"
        Me.AnalysisButton.UseVisualStyleBackColor = True
        '
        'MODFLOWRUN
        '
        Me.MODFLOWRUN.BackColor = System.Drawing.SystemColors.Control
        Me.MODFLOWRUN.ForeColor = System.Drawing.SystemColors.ControlText
        Me.MODFLOWRUN.Location = New System.Drawing.Point(6, 117)
        Me.MODFLOWRUN.Name = "MODFLOWRUN"
        Me.MODFLOWRUN.Size = New System.Drawing.Size(78, 39)
        Me.MODFLOWRUN.TabIndex = 0
        Me.MODFLOWRUN.Text = "MODFLOW (Legacy)"
        Me.MODFLOWRUN.UseVisualStyleBackColor = False
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 24)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.CheckBoxAnalysis)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ButtonWRScen)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label5)
        Me.SplitContainer1.Panel1.Controls.Add(Me.AnalysisButton)
        Me.SplitContainer1.Panel1.Controls.Add(Me.MODFLOWRUN)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Button2)
        Me.SplitContainer1.Panel1.Controls.Add(Me.MODSIMRUN)
        Me.SplitContainer1.Panel1MinSize = 0
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Panel2MinSize = 100
        Me.SplitContainer1.Size = New System.Drawing.Size(830, 601)
        Me.SplitContainer1.SplitterDistance = 106
        Me.SplitContainer1.TabIndex = 25
        '
        'CheckBoxAnalysis
        '
        Me.CheckBoxAnalysis.Location = New System.Drawing.Point(6, 435)
        Me.CheckBoxAnalysis.Name = "CheckBoxAnalysis"
        Me.CheckBoxAnalysis.Size = New System.Drawing.Size(87, 36)
        Me.CheckBoxAnalysis.TabIndex = 26
        Me.CheckBoxAnalysis.Text = "Perform Analysis"
        Me.CheckBoxAnalysis.UseVisualStyleBackColor = True
        '
        'ButtonWRScen
        '
        Me.ButtonWRScen.Location = New System.Drawing.Point(6, 88)
        Me.ButtonWRScen.Name = "ButtonWRScen"
        Me.ButtonWRScen.Size = New System.Drawing.Size(78, 23)
        Me.ButtonWRScen.TabIndex = 25
        Me.ButtonWRScen.Text = "Water Rights"
        Me.ButtonWRScen.UseVisualStyleBackColor = True
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.ButtonNewScn)
        Me.SplitContainer2.Panel1.Controls.Add(Me.ComboBoxScenarioName)
        Me.SplitContainer2.Panel1.Controls.Add(Me.LabelIterCount)
        Me.SplitContainer2.Panel1.Controls.Add(Me.GroupBox1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Label3)
        Me.SplitContainer2.Panel1.Controls.Add(Me.ButtonResetIter)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.TreeViewIterSteps)
        Me.SplitContainer2.Panel1.Controls.Add(Me.ButtonSimulate)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer2.Size = New System.Drawing.Size(720, 601)
        Me.SplitContainer2.SplitterDistance = 329
        Me.SplitContainer2.TabIndex = 3
        '
        'ButtonNewScn
        '
        Me.ButtonNewScn.Location = New System.Drawing.Point(234, 26)
        Me.ButtonNewScn.Name = "ButtonNewScn"
        Me.ButtonNewScn.Size = New System.Drawing.Size(84, 20)
        Me.ButtonNewScn.TabIndex = 31
        Me.ButtonNewScn.Text = "New Scenario"
        Me.ButtonNewScn.UseVisualStyleBackColor = True
        '
        'ComboBoxScenarioName
        '
        Me.ComboBoxScenarioName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxScenarioName.FormattingEnabled = True
        Me.ComboBoxScenarioName.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ComboBoxScenarioName.Location = New System.Drawing.Point(93, 3)
        Me.ComboBoxScenarioName.Name = "ComboBoxScenarioName"
        Me.ComboBoxScenarioName.Size = New System.Drawing.Size(225, 21)
        Me.ComboBoxScenarioName.TabIndex = 30
        '
        'LabelIterCount
        '
        Me.LabelIterCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelIterCount.AutoSize = True
        Me.LabelIterCount.Location = New System.Drawing.Point(4, 561)
        Me.LabelIterCount.Name = "LabelIterCount"
        Me.LabelIterCount.Size = New System.Drawing.Size(82, 13)
        Me.LabelIterCount.TabIndex = 9
        Me.LabelIterCount.Text = "Iteration Count: "
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.TabControlConverg)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 352)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(324, 206)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Convergence/Analysis Settings"
        '
        'TabControlConverg
        '
        Me.TabControlConverg.Controls.Add(Me.TabPage1)
        Me.TabControlConverg.Controls.Add(Me.TabPageConvgTbl)
        Me.TabControlConverg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlConverg.Location = New System.Drawing.Point(3, 16)
        Me.TabControlConverg.Name = "TabControlConverg"
        Me.TabControlConverg.SelectedIndex = 0
        Me.TabControlConverg.Size = New System.Drawing.Size(318, 187)
        Me.TabControlConverg.TabIndex = 8
        Me.TabControlConverg.Tag = ""
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.RadioButtonIterConverge)
        Me.TabPage1.Controls.Add(Me.RadioButton1)
        Me.TabPage1.Controls.Add(Me.TextBoxConverg)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(310, 161)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Settings"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'RadioButtonIterConverge
        '
        Me.RadioButtonIterConverge.AutoSize = True
        Me.RadioButtonIterConverge.Checked = True
        Me.RadioButtonIterConverge.Location = New System.Drawing.Point(14, 32)
        Me.RadioButtonIterConverge.Name = "RadioButtonIterConverge"
        Me.RadioButtonIterConverge.Size = New System.Drawing.Size(79, 17)
        Me.RadioButtonIterConverge.TabIndex = 27
        Me.RadioButtonIterConverge.TabStop = True
        Me.RadioButtonIterConverge.Text = "Iterate Until"
        Me.RadioButtonIterConverge.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(14, 16)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(95, 17)
        Me.RadioButton1.TabIndex = 26
        Me.RadioButton1.Text = "Single Iteration"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'TextBoxConverg
        '
        Me.TextBoxConverg.Location = New System.Drawing.Point(144, 46)
        Me.TextBoxConverg.Name = "TextBoxConverg"
        Me.TextBoxConverg.Size = New System.Drawing.Size(54, 20)
        Me.TextBoxConverg.TabIndex = 5
        Me.TextBoxConverg.Text = "0.2"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(30, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(232, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Convergence Criteria <                     [AF/Month]"
        '
        'TabPageConvgTbl
        '
        Me.TabPageConvgTbl.Controls.Add(Me.DataGridViewConverg)
        Me.TabPageConvgTbl.Location = New System.Drawing.Point(4, 22)
        Me.TabPageConvgTbl.Name = "TabPageConvgTbl"
        Me.TabPageConvgTbl.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageConvgTbl.Size = New System.Drawing.Size(310, 161)
        Me.TabPageConvgTbl.TabIndex = 1
        Me.TabPageConvgTbl.Text = "Statistics"
        Me.TabPageConvgTbl.UseVisualStyleBackColor = True
        '
        'DataGridViewConverg
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewConverg.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewConverg.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewConverg.DefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewConverg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewConverg.Location = New System.Drawing.Point(3, 3)
        Me.DataGridViewConverg.Name = "DataGridViewConverg"
        Me.DataGridViewConverg.ReadOnly = True
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewConverg.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewConverg.RowHeadersVisible = False
        Me.DataGridViewConverg.Size = New System.Drawing.Size(304, 155)
        Me.DataGridViewConverg.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(4, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(83, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Scenario Name:"
        '
        'ButtonResetIter
        '
        Me.ButtonResetIter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonResetIter.Location = New System.Drawing.Point(6, 577)
        Me.ButtonResetIter.Name = "ButtonResetIter"
        Me.ButtonResetIter.Size = New System.Drawing.Size(75, 19)
        Me.ButtonResetIter.TabIndex = 10
        Me.ButtonResetIter.Text = "Reset Index "
        Me.ButtonResetIter.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Maroon
        Me.Label1.Location = New System.Drawing.Point(4, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(115, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Iteration Sequence"
        '
        'TreeViewIterSteps
        '
        Me.TreeViewIterSteps.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TreeViewIterSteps.CheckBoxes = True
        Me.TreeViewIterSteps.Location = New System.Drawing.Point(3, 49)
        Me.TreeViewIterSteps.Name = "TreeViewIterSteps"
        TreeNode1.Checked = True
        TreeNode1.Name = "NodeSubHRU"
        TreeNode1.Text = "Enable Sub-HRUs"
        TreeNode2.Checked = True
        TreeNode2.Name = "SW_WRScenarios"
        TreeNode2.Text = "WR Scenarios"
        TreeNode3.Checked = True
        TreeNode3.Name = "SW_TSeries"
        TreeNode3.Text = "Import Time Series"
        TreeNode4.Checked = True
        TreeNode4.Name = "SW_Flood"
        TreeNode4.Text = "Flood Diversion "
        TreeNode5.Checked = True
        TreeNode5.Name = "SW_WRights"
        TreeNode5.Text = "Water Rights"
        TreeNode6.Checked = True
        TreeNode6.Name = "MODSIMNet"
        TreeNode6.Text = "MODSIM Net Preparation"
        TreeNode7.Checked = True
        TreeNode7.Name = "SW_Ret.Flows"
        TreeNode7.Text = "Import MODFLOW Return Flows"
        TreeNode8.Checked = True
        TreeNode8.Name = "SW_ImpFastReturns"
        TreeNode8.Text = "Import Fast Returns"
        TreeNode9.Checked = True
        TreeNode9.Name = "SW_ExeMODSIM"
        TreeNode9.Text = "Execute MODSIM"
        TreeNode10.Checked = True
        TreeNode10.Name = "SW_Ret.FlowsOUTPUT"
        TreeNode10.Text = "Import MODFLOW to MODSIM Output"
        TreeNode11.Checked = True
        TreeNode11.Name = "MODSIMMain"
        TreeNode11.Text = "MODSIM - Surf.Water Simulation"
        TreeNode12.Checked = True
        TreeNode12.Name = "WB_Exe"
        TreeNode12.Text = "Execute Water Balance (Recharge&Well)"
        TreeNode13.Checked = True
        TreeNode13.Name = "WB_Exp_SFR"
        TreeNode13.Text = "Build SFR File"
        TreeNode14.Checked = True
        TreeNode14.Name = "WaterBalance"
        TreeNode14.Text = "HRU Water Balance"
        TreeNode15.Checked = True
        TreeNode15.Name = "GW_Mason"
        TreeNode15.Text = "Execute Mason Model"
        TreeNode16.Checked = True
        TreeNode16.Name = "GW_Smith"
        TreeNode16.Text = "Execute Smith Model"
        TreeNode17.Checked = True
        TreeNode17.Name = "GW"
        TreeNode17.Text = "Groundwater Modeling"
        TreeNode18.Checked = True
        TreeNode18.Name = "ConvrgCheck"
        TreeNode18.Text = "Perform Convergence Check"
        Me.TreeViewIterSteps.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode6, TreeNode11, TreeNode14, TreeNode17, TreeNode18})
        Me.TreeViewIterSteps.Size = New System.Drawing.Size(323, 300)
        Me.TreeViewIterSteps.TabIndex = 2
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.RichTextBoxMsgs)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.LabelModelOut)
        Me.SplitContainer3.Panel2.Controls.Add(Me.RichTextBoxModelOut)
        Me.SplitContainer3.Size = New System.Drawing.Size(387, 601)
        Me.SplitContainer3.SplitterDistance = 307
        Me.SplitContainer3.TabIndex = 1
        '
        'RichTextBoxMsgs
        '
        Me.RichTextBoxMsgs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextBoxMsgs.Location = New System.Drawing.Point(0, 0)
        Me.RichTextBoxMsgs.Name = "RichTextBoxMsgs"
        Me.RichTextBoxMsgs.Size = New System.Drawing.Size(387, 307)
        Me.RichTextBoxMsgs.TabIndex = 0
        Me.RichTextBoxMsgs.Text = ""
        '
        'LabelModelOut
        '
        Me.LabelModelOut.AutoSize = True
        Me.LabelModelOut.Dock = System.Windows.Forms.DockStyle.Top
        Me.LabelModelOut.Location = New System.Drawing.Point(0, 0)
        Me.LabelModelOut.Name = "LabelModelOut"
        Me.LabelModelOut.Size = New System.Drawing.Size(71, 13)
        Me.LabelModelOut.TabIndex = 2
        Me.LabelModelOut.Text = "Model Output"
        '
        'RichTextBoxModelOut
        '
        Me.RichTextBoxModelOut.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RichTextBoxModelOut.Location = New System.Drawing.Point(3, 16)
        Me.RichTextBoxModelOut.Name = "RichTextBoxModelOut"
        Me.RichTextBoxModelOut.Size = New System.Drawing.Size(383, 247)
        Me.RichTextBoxModelOut.TabIndex = 1
        Me.RichTextBoxModelOut.Text = ""
        '
        'MenuStrip2
        '
        Me.MenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.AnalysisToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip2.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip2.Name = "MenuStrip2"
        Me.MenuStrip2.Size = New System.Drawing.Size(830, 24)
        Me.MenuStrip2.TabIndex = 26
        Me.MenuStrip2.Text = "MenuStrip2"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PreferencesToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'PreferencesToolStripMenuItem
        '
        Me.PreferencesToolStripMenuItem.Name = "PreferencesToolStripMenuItem"
        Me.PreferencesToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.PreferencesToolStripMenuItem.Text = "Preferences ..."
        '
        'AnalysisToolStripMenuItem
        '
        Me.AnalysisToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MODFLOWOutputToolStripMenuItem})
        Me.AnalysisToolStripMenuItem.Name = "AnalysisToolStripMenuItem"
        Me.AnalysisToolStripMenuItem.Size = New System.Drawing.Size(58, 20)
        Me.AnalysisToolStripMenuItem.Text = "Analysis"
        '
        'MODFLOWOutputToolStripMenuItem
        '
        Me.MODFLOWOutputToolStripMenuItem.Name = "MODFLOWOutputToolStripMenuItem"
        Me.MODFLOWOutputToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.MODFLOWOutputToolStripMenuItem.Text = "MODFLOW Output ..."
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(63, 20)
        Me.AboutToolStripMenuItem.Text = "About ..."
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabelStatus, Me.ToolStripStatusLabelElapsed})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 628)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(830, 22)
        Me.StatusStrip1.TabIndex = 27
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabelStatus
        '
        Me.ToolStripStatusLabelStatus.Name = "ToolStripStatusLabelStatus"
        Me.ToolStripStatusLabelStatus.Size = New System.Drawing.Size(42, 17)
        Me.ToolStripStatusLabelStatus.Text = "Ready."
        '
        'ToolStripStatusLabelElapsed
        '
        Me.ToolStripStatusLabelElapsed.Name = "ToolStripStatusLabelElapsed"
        Me.ToolStripStatusLabelElapsed.Size = New System.Drawing.Size(0, 17)
        '
        'Controller
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(830, 650)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.MenuStrip2)
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Name = "Controller"
        Me.Text = "Walker Basin ALVERO Model Builder and Scenario Tool"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.TabControlConverg.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPageConvgTbl.ResumeLayout(False)
        CType(Me.DataGridViewConverg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.Panel2.PerformLayout()
        Me.SplitContainer3.ResumeLayout(False)
        Me.MenuStrip2.ResumeLayout(False)
        Me.MenuStrip2.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents ButtonSimulate As System.Windows.Forms.Button
    Friend WithEvents MODSIMRUN As System.Windows.Forms.Button
    Friend WithEvents MODFLOW As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents AnalysisButton As System.Windows.Forms.Button
    Friend WithEvents MODFLOWRUN As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents TextBoxConverg As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TreeViewIterSteps As System.Windows.Forms.TreeView
    Friend WithEvents RichTextBoxMsgs As System.Windows.Forms.RichTextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents LabelModelOut As System.Windows.Forms.Label
    Friend WithEvents RichTextBoxModelOut As System.Windows.Forms.RichTextBox
    Friend WithEvents LabelIterCount As System.Windows.Forms.Label
    Friend WithEvents ButtonResetIter As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TabControlConverg As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPageConvgTbl As System.Windows.Forms.TabPage
    Friend WithEvents DataGridViewConverg As System.Windows.Forms.DataGridView
    Friend WithEvents RadioButtonIterConverge As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ButtonWRScen As System.Windows.Forms.Button
    Friend WithEvents CheckBoxAnalysis As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonNewScn As System.Windows.Forms.Button
    Friend WithEvents ComboBoxScenarioName As System.Windows.Forms.ComboBox
    Friend WithEvents MenuStrip2 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreferencesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AnalysisToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MODFLOWOutputToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabelStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabelElapsed As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
