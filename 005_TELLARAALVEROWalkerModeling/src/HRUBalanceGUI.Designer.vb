<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HRUBalanceGUI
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
        Me.TextBoxMODSIMFile = New System.Windows.Forms.TextBox()
        Me.CheckBoxMODSIMReady = New System.Windows.Forms.CheckBox()
        Me.TextBoxModflowFile = New System.Windows.Forms.TextBox()
        Me.TextBoxModflow_2File = New System.Windows.Forms.TextBox()
        Me.RadioButtonIWRAvg = New System.Windows.Forms.RadioButton()
        Me.RadioButtonIWRYear = New System.Windows.Forms.RadioButton()
        Me.TextBoxLog = New System.Windows.Forms.TextBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TextBoxMODSIMFile
        '
        Me.TextBoxMODSIMFile.Location = New System.Drawing.Point(12, 12)
        Me.TextBoxMODSIMFile.Name = "TextBoxMODSIMFile"
        Me.TextBoxMODSIMFile.Size = New System.Drawing.Size(400, 20)
        Me.TextBoxMODSIMFile.TabIndex = 0
        '
        'CheckBoxMODSIMReady
        '
        Me.CheckBoxMODSIMReady.AutoSize = True
        Me.CheckBoxMODSIMReady.Location = New System.Drawing.Point(12, 40)
        Me.CheckBoxMODSIMReady.Name = "CheckBoxMODSIMReady"
        Me.CheckBoxMODSIMReady.TabIndex = 1
        Me.CheckBoxMODSIMReady.Text = "MODSIM file ready"
        '
        'TextBoxModflowFile
        '
        Me.TextBoxModflowFile.Location = New System.Drawing.Point(12, 68)
        Me.TextBoxModflowFile.Name = "TextBoxModflowFile"
        Me.TextBoxModflowFile.Size = New System.Drawing.Size(400, 20)
        Me.TextBoxModflowFile.TabIndex = 2
        '
        'TextBoxModflow_2File
        '
        Me.TextBoxModflow_2File.Location = New System.Drawing.Point(12, 96)
        Me.TextBoxModflow_2File.Name = "TextBoxModflow_2File"
        Me.TextBoxModflow_2File.Size = New System.Drawing.Size(400, 20)
        Me.TextBoxModflow_2File.TabIndex = 3
        '
        'RadioButtonIWRAvg
        '
        Me.RadioButtonIWRAvg.AutoSize = True
        Me.RadioButtonIWRAvg.Location = New System.Drawing.Point(12, 124)
        Me.RadioButtonIWRAvg.Name = "RadioButtonIWRAvg"
        Me.RadioButtonIWRAvg.TabIndex = 4
        Me.RadioButtonIWRAvg.Text = "Average IWR"
        '
        'RadioButtonIWRYear
        '
        Me.RadioButtonIWRYear.AutoSize = True
        Me.RadioButtonIWRYear.Location = New System.Drawing.Point(130, 124)
        Me.RadioButtonIWRYear.Name = "RadioButtonIWRYear"
        Me.RadioButtonIWRYear.TabIndex = 7
        Me.RadioButtonIWRYear.Text = "IWR of each year"
        '
        'TextBoxLog
        '
        Me.TextBoxLog.Location = New System.Drawing.Point(12, 152)
        Me.TextBoxLog.Multiline = True
        Me.TextBoxLog.Name = "TextBoxLog"
        Me.TextBoxLog.ReadOnly = True
        Me.TextBoxLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxLog.Size = New System.Drawing.Size(400, 100)
        Me.TextBoxLog.TabIndex = 8
        '
        'OK_Button
        '
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(264, 260)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(71, 23)
        Me.OK_Button.TabIndex = 5
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(341, 260)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(71, 23)
        Me.Cancel_Button.TabIndex = 6
        Me.Cancel_Button.Text = "Cancel"
        '
        'HRUBalanceGUI
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(424, 295)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.TextBoxLog)
        Me.Controls.Add(Me.RadioButtonIWRYear)
        Me.Controls.Add(Me.RadioButtonIWRAvg)
        Me.Controls.Add(Me.TextBoxModflow_2File)
        Me.Controls.Add(Me.TextBoxModflowFile)
        Me.Controls.Add(Me.CheckBoxMODSIMReady)
        Me.Controls.Add(Me.TextBoxMODSIMFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "HRUBalanceGUI"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "HRU Water Balance"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBoxMODSIMFile As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxMODSIMReady As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxModflowFile As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxModflow_2File As System.Windows.Forms.TextBox
    Friend WithEvents RadioButtonIWRAvg As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonIWRYear As System.Windows.Forms.RadioButton
    Friend WithEvents TextBoxLog As System.Windows.Forms.TextBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
End Class
