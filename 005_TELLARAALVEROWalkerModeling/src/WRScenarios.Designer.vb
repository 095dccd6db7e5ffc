<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WRScenarios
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
        Me.TextBoxScenarioName = New System.Windows.Forms.TextBox()
        Me.DataGridViewWR = New System.Windows.Forms.DataGridView()
        Me.WRCostOptionCheckBox = New System.Windows.Forms.CheckBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        CType(Me.DataGridViewWR, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TextBoxScenarioName
        '
        Me.TextBoxScenarioName.Location = New System.Drawing.Point(12, 12)
        Me.TextBoxScenarioName.Name = "TextBoxScenarioName"
        Me.TextBoxScenarioName.Size = New System.Drawing.Size(400, 20)
        Me.TextBoxScenarioName.ReadOnly = True
        Me.TextBoxScenarioName.TabIndex = 0
        '
        'DataGridViewWR
        '
        Me.DataGridViewWR.Location = New System.Drawing.Point(12, 40)
        Me.DataGridViewWR.Name = "DataGridViewWR"
        Me.DataGridViewWR.Size = New System.Drawing.Size(400, 200)
        Me.DataGridViewWR.TabIndex = 3
        '
        'WRCostOptionCheckBox
        '
        Me.WRCostOptionCheckBox.AutoSize = True
        Me.WRCostOptionCheckBox.Location = New System.Drawing.Point(12, 248)
        Me.WRCostOptionCheckBox.Name = "WRCostOptionCheckBox"
        Me.WRCostOptionCheckBox.TabIndex = 4
        Me.WRCostOptionCheckBox.Text = "Transferred water rights at zero cost"
        '
        'OK_Button
        '
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(264, 276)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(71, 23)
        Me.OK_Button.TabIndex = 1
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(341, 276)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(71, 23)
        Me.Cancel_Button.TabIndex = 2
        Me.Cancel_Button.Text = "Cancel"
        '
        'WRScenarios
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(424, 311)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.WRCostOptionCheckBox)
        Me.Controls.Add(Me.DataGridViewWR)
        Me.Controls.Add(Me.TextBoxScenarioName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WRScenarios"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Water Rights Scenarios"
        CType(Me.DataGridViewWR, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBoxScenarioName As System.Windows.Forms.TextBox
    Friend WithEvents DataGridViewWR As System.Windows.Forms.DataGridView
    Friend WithEvents WRCostOptionCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
