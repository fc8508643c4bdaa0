Imports XLImport

''' <summary>
''' Lists the backups logged for the workbook, newest first, and "More Files..."; OK leaves the
''' chosen log entry or string in CompareToObject.
''' </summary>
Public Class CompareDialog
    ''' <summary>
    ''' Runs parallel to lstBackups.Items: the entry at each index is the XLChangeLogItem or the
    ''' "More Files..." text shown in that row, so SelectedIndex picks from both.
    ''' </summary>
    Private lclTargets As New ArrayList

    Public Property LogFile() As XLChangeLog
    Public Property Preferences() As PreferencesFile
    Public Property ActiveWorkbook() As Microsoft.Office.Interop.Excel.Workbook
    Public Property CompareToObject() As Object = Nothing

    Private Sub CompareDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If LogFile IsNot Nothing Then
            ' Walks the log from its last item back, so rows appear in reverse log order; items
            ' that are not backups are skipped.
            For i As Integer = LogFile.Items.Count - 1 To 0 Step -1
                Dim CLI As XLChangeLogItem = LogFile.Items(i)
                If CLI.LogEntry = XLChangeLogItem.LogEntryType.bBackUp Then
                    lclTargets.Add(CLI)
                    lstBackups.Items.Add(Format(CLI.LogDate, "g") & "   " & IO.Path.GetFileName(CLI.LogValue))
                End If
            Next
        End If
        ' Always added last, so the list is never empty and index 0 exists even with no LogFile or
        ' no backups.
        lclTargets.Add("More Files...")
        lstBackups.Items.Add("More Files...")
        lstBackups.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' A double click on the list confirms the same way as OK.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click, lstBackups.DoubleClick
        If lstBackups.SelectedIndex >= 0 Then CompareToObject = lclTargets(lstBackups.SelectedIndex)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
