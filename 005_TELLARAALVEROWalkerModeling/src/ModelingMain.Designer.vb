<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ModelingMain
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
        Me.RadioButtonSimulation = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCalibration = New System.Windows.Forms.RadioButton()
        Me.LabelCALNetwork = New System.Windows.Forms.Label()
        Me.TextBoxCALNetwork = New System.Windows.Forms.TextBox()
        Me.TextBoxMODSIMFile = New System.Windows.Forms.TextBox()
        Me.TextBoxLog = New System.Windows.Forms.TextBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'RadioButtonSimulation
        '
        Me.RadioButtonSimulation.AutoSize = True
        Me.RadioButtonSimulation.Checked = True
        Me.RadioButtonSimulation.Location = New System.Drawing.Point(12, 12)
        Me.RadioButtonSimulation.Name = "RadioButtonSimulation"
        Me.RadioButtonSimulation.TabIndex = 0
        Me.RadioButtonSimulation.TabStop = True
        Me.RadioButtonSimulation.Text = "Simulation run (SIM)"
        '
        'RadioButtonCalibration
        '
        Me.RadioButtonCalibration.AutoSize = True
        Me.RadioButtonCalibration.Location = New System.Drawing.Point(200, 12)
        Me.RadioButtonCalibration.Name = "RadioButtonCalibration"
        Me.RadioButtonCalibration.TabIndex = 4
        Me.RadioButtonCalibration.Text = "Calibration run (CAL)"
        '
        'LabelCALNetwork
        '
        Me.LabelCALNetwork.AutoSize = True
        Me.LabelCALNetwork.Location = New System.Drawing.Point(12, 40)
        Me.LabelCALNetwork.Name = "LabelCALNetwork"
        Me.LabelCALNetwork.Text = "Calibration network (compared in the scenario analysis):"
        '
        'TextBoxCALNetwork
        '
        Me.TextBoxCALNetwork.Location = New System.Drawing.Point(12, 58)
        Me.TextBoxCALNetwork.Name = "TextBoxCALNetwork"
        Me.TextBoxCALNetwork.Size = New System.Drawing.Size(400, 20)
        Me.TextBoxCALNetwork.TabIndex = 1
        '
        'TextBoxMODSIMFile
        '
        Me.TextBoxMODSIMFile.Location = New System.Drawing.Point(12, 86)
        Me.TextBoxMODSIMFile.Name = "TextBoxMODSIMFile"
        Me.TextBoxMODSIMFile.Size = New System.Drawing.Size(400, 20)
        Me.TextBoxMODSIMFile.TabIndex = 5
        '
        'TextBoxLog
        '
        Me.TextBoxLog.Location = New System.Drawing.Point(12, 114)
        Me.TextBoxLog.Multiline = True
        Me.TextBoxLog.Name = "TextBoxLog"
        Me.TextBoxLog.ReadOnly = True
        Me.TextBoxLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxLog.Size = New System.Drawing.Size(400, 120)
        Me.TextBoxLog.TabIndex = 6
        '
        'OK_Button
        '
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(264, 242)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(71, 23)
        Me.OK_Button.TabIndex = 2
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(341, 242)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(71, 23)
        Me.Cancel_Button.TabIndex = 3
        Me.Cancel_Button.Text = "Cancel"
        '
        'ModelingMain
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(424, 277)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.TextBoxLog)
        Me.Controls.Add(Me.TextBoxMODSIMFile)
        Me.Controls.Add(Me.TextBoxCALNetwork)
        Me.Controls.Add(Me.LabelCALNetwork)
        Me.Controls.Add(Me.RadioButtonCalibration)
        Me.Controls.Add(Me.RadioButtonSimulation)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ModelingMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MODSIM"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RadioButtonSimulation As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCalibration As System.Windows.Forms.RadioButton
    Friend WithEvents LabelCALNetwork As System.Windows.Forms.Label
    Friend WithEvents TextBoxCALNetwork As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxMODSIMFile As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxLog As System.Windows.Forms.TextBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
