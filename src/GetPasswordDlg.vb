''' <summary>
''' A modal dialog that collects a password: OK or Cancel sets DialogResult and closes the form, and
''' the caller then reads the typed text through Password, which reads PwdEntry directly.
''' </summary>
Public Class GetPasswordDlg
    Public ReadOnly Property Password() As String
        Get
            Return Me.PwdEntry.Text
        End Get
    End Property
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
