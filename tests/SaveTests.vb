Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' Tests of logging, backups and saving, driven through AddInHarness. Log rows are read through
''' AddInHarness.Log, and the expected backup names carry a counter starting at 1.
''' </summary>
Public Class SaveTests
    ''' <summary>The backup of that name in the default backup folder beside the workbooks.</summary>
    Private Shared Function Backup(ByVal H As AddInHarness, ByVal Name As String) As String
        Return Path.Combine(H.Folder, "Auditor Backups", Name)
    End Function

    Private Shared Sub SetCell(ByVal W As Excel.Workbook, ByVal Row As Integer, ByVal Value As Object)
        ' Writes column A of Sheet1, which leaves the workbook unsaved.
        W.Worksheets("Sheet1").Cells(Row, 1).Value = Value
    End Sub

    <Fact>
    Public Sub SaveAndBackupNow_LogsBacksUpAndSaves()
        Using H As New AddInHarness()
            Dim F As String = H.MakeBook("Book.xlsx", {"1"})
            Dim W As Excel.Workbook = H.App.Workbooks.Open(F)
            SetCell(W, 2, 2)
            H.Button("Save and Backup Now").PerformClick()
            Dim Log As List(Of String) = AddInHarness.Log(W)
            Dim S As Excel.Worksheet = W.Worksheets("SSALog")
            ' The log sheet is very hidden, so a user cannot unhide it from Excel's menus.
            Assert.Equal(Excel.XlSheetVisibility.xlSheetVeryHidden, S.Visible)
            Assert.Equal({"Date", "Type", "Value", "User"}, {1, 2, 3, 4}.Select(Function(C) CStr(S.Cells(1, C).Value)))
            ' The header takes row 1, so the newest entry is on row Log.Count + 1.
            Assert.Equal(H.App.UserName, S.Cells(Log.Count + 1, 4).Value)
            Assert.StartsWith("bBackUp ", Log(Log.Count - 2))
            ' The backup is numbered 2 because opening the book already made backup 1.
            Assert.EndsWith("Auditor Backups\Book_Backup_2.xlsx", Log(Log.Count - 2))
            Assert.Equal("sSave " & F, Log.Last())
            Assert.True(W.Saved)
            Assert.Contains("sSave", File.ReadAllText(F))
            ' Both the saved file and the backup contain the sSave row, so the log entry is
            ' complete before the backup is copied.
            Assert.Contains("sSave", File.ReadAllText(Backup(H, "Book_Backup_2.xlsx")))
            ' A second click with no edit still backs up, as number 3.
            H.Button("Save and Backup Now").PerformClick()
            Assert.True(File.Exists(Backup(H, "Book_Backup_3.xlsx")))

            ' A workbook never saved asks for its name first.
            Dim N As Excel.Workbook = H.App.Workbooks.Add()
            Dim NF As String = Path.Combine(H.Folder, "New.xlsx")
            AddInHarness.AnswerFile(NF)
            H.Button("Save and Backup Now").PerformClick()
            Assert.Equal(NF, N.FullName)
            ' The backup entry is reduced to its type because its value holds a generated path.
            Assert.Equal({"bBackUp", "sSaveAs " & NF}, AddInHarness.Log(N).Select(Function(L) If(L.StartsWith("bBackUp"), "bBackUp", L)))
            Assert.True(File.Exists(NF))
            Assert.True(File.Exists(Backup(H, "New_Backup_1.xlsx")))
        End Using
    End Sub

    <Fact>
    Public Sub Open_RecordsOutsideChangesAndMoves()
        Using H As New AddInHarness()
            Dim F As String = H.MakeBook("Book.xlsx", {"1"})
            Dim W As Excel.Workbook = H.App.Workbooks.Open(F)
            ' Opening a book that has no log writes the open entry, then a backup, and saves; this
            ' is why Saved is true and the file text contains bBackUp.
            Assert.Equal("oOpenFile " & F, AddInHarness.Log(W)(0))
            Assert.EndsWith("Auditor Backups\Book_Backup_1.xlsx", AddInHarness.Log(W)(1))
            Assert.True(W.Saved)
            Assert.Contains("bBackUp", File.ReadAllText(F))
            Assert.True(File.Exists(Backup(H, "Book_Backup_1.xlsx")))
            W.Close()
            ' Reopening an unchanged book adds no entries and no backup, so the count stays at 2.
            Assert.Equal(2, AddInHarness.Log(H.App.Workbooks.Open(F)).Count)
            H.App.ActiveWorkbook.Close()
            Assert.False(File.Exists(Backup(H, "Book_Backup_2.xlsx")))

            ' Saved without the add-in: another Last Author, then another Last Save Time.
            Dim N As Integer = 2
            ' Each edit replaces the text of the o:LastAuthor or o:LastSaved property, which
            ' imitates a save made outside the add-in.
            For Each Edit As String() In {({"LastAuthor", "Someone Else"}), ({"LastSaved", "2001-01-01T00:00:00Z"})}
                File.WriteAllText(F, Regex.Replace(File.ReadAllText(F), "<o:" & Edit(0) & ">[^<]*", "<o:" & Edit(0) & ">" & Edit(1)))
                W = H.App.Workbooks.Open(F)
                Dim Log As List(Of String) = AddInHarness.Log(W)
                ' Every outside save adds an open entry and a backup entry. The first edit has
                ' N=2, so it expects 4 rows, the open at index 2 and Book_Backup_2; the second
                ' edit expects 6 rows.
                Assert.Equal(N * 2, Log.Count)
                Assert.Equal("oOpenFile " & F, Log(Log.Count - 2))
                Assert.True(File.Exists(Backup(H, "Book_Backup_" & N & ".xlsx")), Edit(0))
                W.Close()
                N += 1
            Next

            Dim Moved As String = Path.Combine(Directory.CreateDirectory(Path.Combine(H.Folder, "Moved")).FullName, "Book.xlsx")
            File.Move(F, Moved)
            W = H.App.Workbooks.Open(Moved)
            ' The six earlier rows plus one open entry make 7, so a move is logged with the new
            ' path but makes no backup, as the missing backup folder confirms.
            Assert.Equal(7, AddInHarness.Log(W).Count)
            Assert.Equal("oOpenFile " & Moved, AddInHarness.Log(W).Last())
            Assert.False(Directory.Exists(Path.Combine(H.Folder, "Moved", "Auditor Backups")))
        End Using
    End Sub

    ''' <summary>
    ''' Weekly by default; the workbook's own override (SSALog!D1) wins. DaysAgo dates the last
    ''' backup (the one the open made).
    ''' </summary>
    <Theory>
    <InlineData("Default", 0, False)>
    <InlineData("Default", 7, True)>
    <InlineData("Daily", 1, True)>
    <InlineData("Never", 30, False)>
    <InlineData("Always", 0, True)>
    Public Sub Save_BacksUpWhenThePolicyOrTheOverrideSays(ByVal Override As String, ByVal DaysAgo As Integer, ByVal BacksUp As Boolean)
        Using H As New AddInHarness()
            Dim F As String = H.MakeBook("Book.xlsx", {"1"})
            Dim W As Excel.Workbook = H.App.Workbooks.Open(F)
            ' Row 3 of SSALog is the backup entry written on open (row 1 is the header, row 2 the
            ' open), so this dates the last backup DaysAgo days back.
            W.Worksheets("SSALog").Cells(3, 1).Value = Now.AddDays(-DaysAgo)
            If Override <> "Default" Then SpreadsheetAuditor.LogFns.SetOverrideSetting(W, Override)
            SetCell(W, 2, 2)
            W.UserSave(False)
            Dim Log As List(Of String) = AddInHarness.Log(W)
            Assert.Equal("sSave " & F, Log.Last())
            ' The log holds open, backup and save (3 rows), plus one more when this save backs up;
            ' with the default, 7 days triggers a backup and 0 days does not.
            Assert.Equal(If(BacksUp, 4, 3), Log.Count)
            Assert.Equal(BacksUp, File.Exists(Backup(H, "Book_Backup_2.xlsx")))
            Assert.True(W.Saved)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAs_AsksForTheNameAndBacksUpUnderTheNewName()
        Using H As New AddInHarness()
            ' A new workbook has no log: its first save asks for a name and makes no backup.
            Dim W As Excel.Workbook = H.App.Workbooks.Add()
            SetCell(W, 1, 1)
            Dim F As String = Path.Combine(H.Folder, "New.xlsx")
            AddInHarness.AnswerFile(F)
            W.UserSave(False)
            ' The first save of a new book asks for a name through the dialog and logs only the
            ' save-as.
            Assert.Equal({"sSaveAs " & F}, AddInHarness.Log(W))
            Assert.True(File.Exists(F))
            ' A log without a backup: the first save backs up, the next the same day does not.
            SetCell(W, 2, 2)
            W.UserSave(False)
            SetCell(W, 3, 3)
            W.UserSave(False)
            Assert.Equal({"sSaveAs", "bBackUp", "sSave", "sSave"}, AddInHarness.Log(W).Select(Function(L) L.Split(" "c)(0)))
            Assert.True(File.Exists(Backup(H, "New_Backup_1.xlsx")))

            ' Row 3 is the first backup's entry here too, after sSaveAs on row 2; eight days
            ' exceeds the weekly default.
            W.Worksheets("SSALog").Cells(3, 1).Value = Now.AddDays(-8)
            Dim F2 As String = Path.Combine(H.Folder, "Other.xlsx")
            AddInHarness.AnswerFile(F2)
            ' UserSave(True) is Save As, so the backup is named after the new file and numbered
            ' from 1.
            W.UserSave(True)
            Dim Log As List(Of String) = AddInHarness.Log(W)
            Assert.Equal(F2, W.FullName)
            Assert.EndsWith("Auditor Backups\Other_Backup_1.xlsx", Log(Log.Count - 2))
            Assert.Equal("sSaveAs " & F2, Log.Last())
            Assert.True(File.Exists(Backup(H, "Other_Backup_1.xlsx")))
            Assert.Contains("sSaveAs", File.ReadAllText(F2))

            ' A cancelled dialog saves nothing.
            SetCell(W, 4, 4)
            AddInHarness.AnswerWith("Cancel")
            ' On Cancel nothing is renamed, logged or saved, and the edit keeps the book unsaved.
            W.UserSave(True)
            Assert.Equal(F2, W.FullName)
            Assert.Equal(Log.Count, AddInHarness.Log(W).Count)
            Assert.False(W.Saved)
        End Using
    End Sub

    <Theory>
    <InlineData("Yes", False, True)>
    <InlineData("No", False, False)>
    <InlineData("Cancel", True, False)>
    Public Sub Close_WithChanges_AsksToSave(ByVal Answer As String, ByVal StaysOpen As Boolean, ByVal Saves As Boolean)
        Using H As New AddInHarness()
            Dim F As String = H.MakeBook("Book.xlsx", {"1"})
            Dim W As Excel.Workbook = H.App.Workbooks.Open(F)
            SetCell(W, 2, 2)
            Dim Asked As String = Nothing
            ' The handler records the dialog title and clicks the button named by the case.
            AddInHarness.Answer(Sub(D)
                                    Asked = D.Text
                                    AddInHarness.ClickButton(D, Answer)
                                End Sub)
            W.Close()
            Assert.Equal("Save File", Asked)
            ' Only Cancel keeps the workbook in the application's list.
            Assert.Equal(StaysOpen, H.App.Workbooks.Cast(Of Excel.Workbook)().Contains(W))
            Assert.Equal(Saves, File.ReadAllText(F).Contains("sSave"))
            Assert.Equal(Saves, W.Saved)
        End Using
    End Sub
End Class
