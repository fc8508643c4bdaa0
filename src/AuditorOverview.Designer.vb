<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AuditorOverview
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
        Me.FileCtrl = New SpreadsheetAuditor.SSAFile
        Me.SuspendLayout()
        '
        'FileCtrl
        '
        Me.FileCtrl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FileCtrl.Location = New System.Drawing.Point(0, 0)
        Me.FileCtrl.Name = "FileCtrl"
        Me.FileCtrl.Size = New System.Drawing.Size(857, 505)
        Me.FileCtrl.TabIndex = 0
        '
        'AuditorOverview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(857, 505)
        Me.Controls.Add(Me.FileCtrl)
        Me.Name = "AuditorOverview"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Spreadsheet Auditor"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FileCtrl As SpreadsheetAuditor.SSAFile

End Class
