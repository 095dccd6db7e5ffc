<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MODFLOWOutput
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
        Me.CheckBoxMason = New System.Windows.Forms.CheckBox()
        Me.CheckBoxSmith = New System.Windows.Forms.CheckBox()
        Me.ButtonGenAnalysis = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.LabelActiveRun = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'CheckBoxMason
        '
        Me.CheckBoxMason.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckBoxMason.AutoSize = True
        Me.CheckBoxMason.Checked = True
        Me.CheckBoxMason.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxMason.Location = New System.Drawing.Point(93, 68)
        Me.CheckBoxMason.Name = "CheckBoxMason"
        Me.CheckBoxMason.Size = New System.Drawing.Size(58, 17)
        Me.CheckBoxMason.TabIndex = 2
        Me.CheckBoxMason.Text = "Mason"
        Me.CheckBoxMason.UseVisualStyleBackColor = True
        '
        'CheckBoxSmith
        '
        Me.CheckBoxSmith.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckBoxSmith.AutoSize = True
        Me.CheckBoxSmith.Checked = True
        Me.CheckBoxSmith.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxSmith.Location = New System.Drawing.Point(35, 68)
        Me.CheckBoxSmith.Name = "CheckBoxSmith"
        Me.CheckBoxSmith.Size = New System.Drawing.Size(52, 17)
        Me.CheckBoxSmith.TabIndex = 3
        Me.CheckBoxSmith.Text = "Smith"
        Me.CheckBoxSmith.UseVisualStyleBackColor = True
        '
        'ButtonGenAnalysis
        '
        Me.ButtonGenAnalysis.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonGenAnalysis.Location = New System.Drawing.Point(35, 94)
        Me.ButtonGenAnalysis.Name = "ButtonGenAnalysis"
        Me.ButtonGenAnalysis.Size = New System.Drawing.Size(238, 23)
        Me.ButtonGenAnalysis.TabIndex = 4
        Me.ButtonGenAnalysis.Text = "Generate Debug Summary in DB"
        Me.ButtonGenAnalysis.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripProgressBar1, Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 146)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(329, 22)
        Me.StatusStrip1.TabIndex = 14
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(100, 16)
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(111, 17)
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        '
        'LabelActiveRun
        '
        Me.LabelActiveRun.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelActiveRun.Location = New System.Drawing.Point(32, 26)
        Me.LabelActiveRun.Name = "LabelActiveRun"
        Me.LabelActiveRun.Size = New System.Drawing.Size(285, 30)
        Me.LabelActiveRun.TabIndex = 15
        Me.LabelActiveRun.Text = "Active Scenario Run:"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(32, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(128, 13)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "Active Scenario Run:"
        '
        'MODFLOWOutput
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(329, 168)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LabelActiveRun)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ButtonGenAnalysis)
        Me.Controls.Add(Me.CheckBoxSmith)
        Me.Controls.Add(Me.CheckBoxMason)
        Me.Name = "MODFLOWOutput"
        Me.Text = "MODFLOWOutput"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CheckBoxMason As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSmith As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonGenAnalysis As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents LabelActiveRun As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
