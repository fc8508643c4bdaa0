<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OptionsDialog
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.MaximizeChk = New System.Windows.Forms.CheckBox()
        Me.PrecedentsLevel = New System.Windows.Forms.NumericUpDown()
        Me.DependentsLevel = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.DecodeLogSheetBtn = New System.Windows.Forms.Button()
        Me.ShowLogSheetChk = New System.Windows.Forms.CheckBox()
        Me.DevMode = New System.Windows.Forms.CheckBox()
        Me.DisableChk = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.OverrideBackups = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.HistoryBox = New System.Windows.Forms.TextBox()
        Me.BackupType = New System.Windows.Forms.ComboBox()
        Me.NotifyErrors = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.PrecedentsLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DependentsLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(307, 211)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'MaximizeChk
        '
        Me.MaximizeChk.AutoSize = True
        Me.MaximizeChk.Location = New System.Drawing.Point(307, 162)
        Me.MaximizeChk.Name = "MaximizeChk"
        Me.MaximizeChk.Size = New System.Drawing.Size(117, 17)
        Me.MaximizeChk.TabIndex = 2
        Me.MaximizeChk.Text = "Maximize Overview"
        Me.MaximizeChk.UseVisualStyleBackColor = True
        '
        'PrecedentsLevel
        '
        Me.PrecedentsLevel.Location = New System.Drawing.Point(127, 19)
        Me.PrecedentsLevel.Name = "PrecedentsLevel"
        Me.PrecedentsLevel.Size = New System.Drawing.Size(44, 20)
        Me.PrecedentsLevel.TabIndex = 3
        Me.PrecedentsLevel.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'DependentsLevel
        '
        Me.DependentsLevel.Location = New System.Drawing.Point(295, 19)
        Me.DependentsLevel.Name = "DependentsLevel"
        Me.DependentsLevel.Size = New System.Drawing.Size(44, 20)
        Me.DependentsLevel.TabIndex = 4
        Me.DependentsLevel.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(17, 21)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(95, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Precedents Levels"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(191, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(99, 13)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Dependents Levels"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.PrecedentsLevel)
        Me.GroupBox2.Controls.Add(Me.DependentsLevel)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 98)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(428, 53)
        Me.GroupBox2.TabIndex = 17
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Dependents / Precedents"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.DecodeLogSheetBtn)
        Me.GroupBox3.Controls.Add(Me.ShowLogSheetChk)
        Me.GroupBox3.Controls.Add(Me.DevMode)
        Me.GroupBox3.Controls.Add(Me.DisableChk)
        Me.GroupBox3.Location = New System.Drawing.Point(6, 157)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(292, 68)
        Me.GroupBox3.TabIndex = 18
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Beta Settings"
        '
        'DecodeLogSheetBtn
        '
        Me.DecodeLogSheetBtn.Location = New System.Drawing.Point(178, 36)
        Me.DecodeLogSheetBtn.Name = "DecodeLogSheetBtn"
        Me.DecodeLogSheetBtn.Size = New System.Drawing.Size(105, 23)
        Me.DecodeLogSheetBtn.TabIndex = 22
        Me.DecodeLogSheetBtn.Text = "Decode Log Sheet"
        Me.DecodeLogSheetBtn.UseVisualStyleBackColor = True
        '
        'ShowLogSheetChk
        '
        Me.ShowLogSheetChk.AutoSize = True
        Me.ShowLogSheetChk.Checked = True
        Me.ShowLogSheetChk.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ShowLogSheetChk.Location = New System.Drawing.Point(178, 13)
        Me.ShowLogSheetChk.Name = "ShowLogSheetChk"
        Me.ShowLogSheetChk.Size = New System.Drawing.Size(105, 17)
        Me.ShowLogSheetChk.TabIndex = 21
        Me.ShowLogSheetChk.Text = "Show Log Sheet"
        Me.ShowLogSheetChk.UseVisualStyleBackColor = True
        '
        'DevMode
        '
        Me.DevMode.AutoSize = True
        Me.DevMode.Location = New System.Drawing.Point(6, 40)
        Me.DevMode.Name = "DevMode"
        Me.DevMode.Size = New System.Drawing.Size(105, 17)
        Me.DevMode.TabIndex = 20
        Me.DevMode.Text = "Developer Mode"
        Me.DevMode.UseVisualStyleBackColor = True
        '
        'DisableChk
        '
        Me.DisableChk.AutoSize = True
        Me.DisableChk.Location = New System.Drawing.Point(6, 19)
        Me.DisableChk.Name = "DisableChk"
        Me.DisableChk.Size = New System.Drawing.Size(123, 17)
        Me.DisableChk.TabIndex = 19
        Me.DisableChk.Text = "DISABLE AUDITOR"
        Me.DisableChk.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.OverrideBackups)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.HistoryBox)
        Me.GroupBox1.Controls.Add(Me.BackupType)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(427, 80)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Backup Settings"
        '
        'OverrideBackups
        '
        Me.OverrideBackups.FormattingEnabled = True
        Me.OverrideBackups.Items.AddRange(New Object() {"Default", "Always", "Daily", "Weekly", "Monthly", "Never"})
        Me.OverrideBackups.Location = New System.Drawing.Point(323, 45)
        Me.OverrideBackups.Name = "OverrideBackups"
        Me.OverrideBackups.Size = New System.Drawing.Size(98, 21)
        Me.OverrideBackups.TabIndex = 25
        Me.OverrideBackups.Text = "Default"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(170, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(147, 13)
        Me.Label3.TabIndex = 24
        Me.Label3.Text = "Override (this workbook only):"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 13)
        Me.Label2.TabIndex = 23
        Me.Label2.Text = "Default:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 22
        Me.Label1.Text = "Location:"
        '
        'HistoryBox
        '
        Me.HistoryBox.Location = New System.Drawing.Point(61, 19)
        Me.HistoryBox.Name = "HistoryBox"
        Me.HistoryBox.Size = New System.Drawing.Size(360, 20)
        Me.HistoryBox.TabIndex = 21
        '
        'BackupType
        '
        Me.BackupType.FormattingEnabled = True
        Me.BackupType.Items.AddRange(New Object() {"Always", "Daily", "Weekly", "Monthly", "Never"})
        Me.BackupType.Location = New System.Drawing.Point(61, 45)
        Me.BackupType.Name = "BackupType"
        Me.BackupType.Size = New System.Drawing.Size(91, 21)
        Me.BackupType.TabIndex = 20
        Me.BackupType.Text = "Always"
        '
        'NotifyErrors
        '
        Me.NotifyErrors.AutoSize = True
        Me.NotifyErrors.Location = New System.Drawing.Point(307, 185)
        Me.NotifyErrors.Name = "NotifyErrors"
        Me.NotifyErrors.Size = New System.Drawing.Size(141, 17)
        Me.NotifyErrors.TabIndex = 21
        Me.NotifyErrors.Text = "Notify when errors occur"
        Me.NotifyErrors.UseVisualStyleBackColor = True
        '
        'OptionsDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(456, 246)
        Me.Controls.Add(Me.NotifyErrors)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.MaximizeChk)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "OptionsDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Spreadsheet Auditor Options"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.PrecedentsLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DependentsLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents MaximizeChk As System.Windows.Forms.CheckBox
    Friend WithEvents PrecedentsLevel As System.Windows.Forms.NumericUpDown
    Friend WithEvents DependentsLevel As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents DisableChk As System.Windows.Forms.CheckBox
    Friend WithEvents DevMode As System.Windows.Forms.CheckBox
    Friend WithEvents ShowLogSheetChk As System.Windows.Forms.CheckBox
    Friend WithEvents DecodeLogSheetBtn As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OverrideBackups As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents HistoryBox As System.Windows.Forms.TextBox
    Friend WithEvents BackupType As System.Windows.Forms.ComboBox
    Friend WithEvents NotifyErrors As System.Windows.Forms.CheckBox

End Class
