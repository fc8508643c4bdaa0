Imports System.Windows.Forms

''' <summary>
''' Records one problem: the constructor appends a dated line (where, message, detail, separated by
''' tabs) to errorFile, unless it is "", and shows a message box when notify is True. It never throws.
''' </summary>
Public Class ErrorHandler
    Public Sub New(ByVal errorFile As String, ByVal where As String, ByVal message As String, ByVal detail As String, ByVal notify As Boolean)
        Try
            If errorFile <> "" Then
                IO.File.AppendAllText(errorFile, Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & where & vbTab & message & vbTab & detail & Environment.NewLine)
            End If
        Catch
        End Try
        Try
            If notify Then MessageBox.Show(where & ": " & message & If(detail <> "", vbCrLf & detail, ""), "Spreadsheet Auditor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch
        End Try
    End Sub
End Class
