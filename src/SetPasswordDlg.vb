Public Class SetPasswordDlg
    ''' <summary>
    ''' The new administrator password; an empty one clears it.
    ''' </summary>
    Public ReadOnly Property Password() As String
        Get
            Return Me.PwdEntry.Text
        End Get
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The dialog closes with OK only when both entries match.
        If Me.PwdEntry.Text <> Me.PwdConfirm.Text Then
            MsgBox("The passwords do not match.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
            Exit Sub
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
