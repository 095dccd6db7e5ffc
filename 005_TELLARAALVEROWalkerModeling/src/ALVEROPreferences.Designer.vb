<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ALVEROPreferences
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
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.ButtonWSpaceBrowse = New System.Windows.Forms.Button()
        Me.TextBoxScnWorkspace = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TreeViewSettings = New System.Windows.Forms.TreeView()
        Me.LabelScn = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TextBoxEditItem = New System.Windows.Forms.TextBox()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
        Me.ButtonApply = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.Location = New System.Drawing.Point(385, 409)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(63, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'ButtonWSpaceBrowse
        '
        Me.ButtonWSpaceBrowse.Location = New System.Drawing.Point(17, 27)
        Me.ButtonWSpaceBrowse.Name = "ButtonWSpaceBrowse"
        Me.ButtonWSpaceBrowse.Size = New System.Drawing.Size(58, 19)
        Me.ButtonWSpaceBrowse.TabIndex = 33
        Me.ButtonWSpaceBrowse.Text = "Browse ..."
        Me.ButtonWSpaceBrowse.UseVisualStyleBackColor = True
        '
        'TextBoxScnWorkspace
        '
        Me.TextBoxScnWorkspace.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBoxScnWorkspace.Location = New System.Drawing.Point(86, 12)
        Me.TextBoxScnWorkspace.Multiline = True
        Me.TextBoxScnWorkspace.Name = "TextBoxScnWorkspace"
        Me.TextBoxScnWorkspace.Size = New System.Drawing.Size(362, 35)
        Me.TextBoxScnWorkspace.TabIndex = 32
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(9, 11)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(71, 13)
        Me.Label9.TabIndex = 31
        Me.Label9.Text = "Workspace"
        '
        'TreeViewSettings
        '
        Me.TreeViewSettings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TreeViewSettings.Location = New System.Drawing.Point(12, 72)
        Me.TreeViewSettings.Name = "TreeViewSettings"
        Me.TreeViewSettings.Size = New System.Drawing.Size(436, 303)
        Me.TreeViewSettings.TabIndex = 34
        '
        'LabelScn
        '
        Me.LabelScn.AutoSize = True
        Me.LabelScn.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelScn.Location = New System.Drawing.Point(14, 55)
        Me.LabelScn.Name = "LabelScn"
        Me.LabelScn.Size = New System.Drawing.Size(65, 13)
        Me.LabelScn.TabIndex = 35
        Me.LabelScn.Text = "Scenario: "
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 84.30851!))
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxEditItem, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonBrowse, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(10, 381)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(369, 51)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'TextBoxEditItem
        '
        Me.TextBoxEditItem.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxEditItem.Location = New System.Drawing.Point(61, 3)
        Me.TextBoxEditItem.Multiline = True
        Me.TextBoxEditItem.Name = "TextBoxEditItem"
        Me.TextBoxEditItem.Size = New System.Drawing.Size(305, 45)
        Me.TextBoxEditItem.TabIndex = 33
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Enabled = False
        Me.ButtonBrowse.Location = New System.Drawing.Point(3, 3)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.Size = New System.Drawing.Size(52, 20)
        Me.ButtonBrowse.TabIndex = 35
        Me.ButtonBrowse.Text = "Browse ..."
        Me.ButtonBrowse.UseVisualStyleBackColor = True
        '
        'ButtonApply
        '
        Me.ButtonApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonApply.Enabled = False
        Me.ButtonApply.Location = New System.Drawing.Point(13, 409)
        Me.ButtonApply.Name = "ButtonApply"
        Me.ButtonApply.Size = New System.Drawing.Size(52, 20)
        Me.ButtonApply.TabIndex = 36
        Me.ButtonApply.Text = "Apply"
        Me.ButtonApply.UseVisualStyleBackColor = True
        '
        'ALVEROPreferences
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 438)
        Me.Controls.Add(Me.ButtonApply)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.LabelScn)
        Me.Controls.Add(Me.TreeViewSettings)
        Me.Controls.Add(Me.ButtonWSpaceBrowse)
        Me.Controls.Add(Me.TextBoxScnWorkspace)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ALVEROPreferences"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ALVEROPreferences"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents ButtonWSpaceBrowse As System.Windows.Forms.Button
    Friend WithEvents TextBoxScnWorkspace As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents TreeViewSettings As System.Windows.Forms.TreeView
    Friend WithEvents LabelScn As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TextBoxEditItem As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents ButtonApply As System.Windows.Forms.Button

End Class
