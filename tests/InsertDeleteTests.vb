Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Xunit

Public Class InsertDeleteTests
    ''' <summary>
    ''' Each cell holds 10 * row + column as text, which MakeBook stores as a number.
    ''' </summary>
    Private Shared ReadOnly Grid()() As String = {New String() {"11", "12", "13", "14"}, New String() {"21", "22", "23", "24"}, New String() {"31", "32", "33", "34"}, New String() {"41", "42", "43", "44"}}

    ''' <summary>
    ''' Clicks a command bar button by its path, "BAR/CAPTION[/CAPTION]", as the host's menu command
    ''' does; True when a handler cancelled Excel's own command behind the button.
    ''' </summary>
    Private Shared Function Menu(ByVal H As AddInHarness, ByVal ButtonPath As String) As Boolean
        ' P(0) names the bar and P(1) a control on it. Any further parts walk down nested popups.
        Dim P() As String = ButtonPath.Split("/"c)
        Dim C As Object = H.App.CommandBars(P(0)).Controls(P(1))
        For i As Integer = 2 To P.Length - 1
            C = C.Controls(P(i))
        Next
        ' C is late-bound, so the control converts to a CommandBarButton by implicit conversion.
        Dim B As Microsoft.Office.Core.CommandBarButton = C
        Dim Cancelled As Boolean
        ' This handler is attached after the add-in's own, so it reads Cancel as their handlers
        ' left it.
        AddHandler B.Click, Sub(Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Cancelled = Cancel
        B.Execute()
        Return Cancelled
    End Function

    ''' <summary>Asserts cells given as "B1=12,D4=" (empty after "=" means a blank cell).</summary>
    Private Shared Sub AssertCells(ByVal S As Excel.Worksheet, ByVal Cells As String)
        For Each C As String In Cells.Split(","c)
            Dim P() As String = C.Split("="c)
            ' Numeric cells read back as Double, so "B1=12" is compared with 12.0 and a blank cell
            ' with Nothing.
            Assert.Equal(If(P(1) = "", Nothing, CObj(CDbl(P(1)))), S.Range(P(0)).Value)
        Next
    End Sub

    <Fact>
    Public Sub WholeRowsAndColumns_FromTheMenus_ShiftAndLogWithoutAsking()
        Using H As New AddInHarness()
            Dim W As Excel.Workbook = H.App.Workbooks.Open(H.MakeBook("Whole.xlsx", Grid))
            Dim S As Excel.Worksheet = W.Worksheets("Sheet1")
            ' A whole column or row selection inserts or deletes without any dialog. The log
            ' records the type and the sheet-qualified address.
            S.Range("B:B").Select()
            Menu(H, "Column/&Columns")
            Assert.Equal("nInsertColumns Sheet1!$B:$B", AddInHarness.Log(W).Last())
            AssertCells(S, "A1=11,B1=,C1=12,E4=44")
            ' Each area of a multi-area selection appears in the log with its own sheet prefix.
            S.Range("1:1,3:3").Select()
            Menu(H, "Row/&Delete")
            Assert.Equal("dDeleteRange Sheet1!$1:$1,Sheet1!$3:$3", AddInHarness.Log(W).Last())
            AssertCells(S, "A1=21,A2=41,A3=")
            S.Range("C:C").Select()
            ' True means the add-in cancelled Excel's own Delete command and did the deletion
            ' itself.
            Assert.True(Menu(H, "Worksheet Menu Bar/&Edit/&Delete..."))
            Assert.Equal("dDeleteColumns Sheet1!$C:$C", AddInHarness.Log(W).Last())
            ' Trace: after B was inserted and rows 1 and 3 deleted, row 1 is 21,_,22,23,24.
            ' Deleting C leaves 21,_,23,24, and row 2 becomes 41,_,43,44.
            AssertCells(S, "C1=23,D2=44,E2=")
        End Using
    End Sub

    ''' <summary>
    ''' A partial selection asks with the Insert or Delete dialog, whichever menu it comes from; the
    ''' choice decides the shift and the logged type, a whole row or column choice the logged
    ''' address. Cancel changes and logs nothing. The grid holds 10 * row + column.
    ''' </summary>
    <Theory>
    <InlineData("Cell/Insert C&ells...", "Shift cells right", "nInsertColumns 'My Sheet'!$B$2:$C$3", "D2=22,D1=14,B2=")>
    <InlineData("Worksheet Menu Bar/&Insert/Insert C&ells...", "Shift cells down", "nInsertRange 'My Sheet'!$B$2:$C$3", "B4=22,A4=41,B2=")>
    <InlineData("Row/&Rows", "Entire row", "nInsertRange 'My Sheet'!$2:$3", "A4=21,A2=")>
    <InlineData("Column/&Columns", "Entire column", "nInsertColumns 'My Sheet'!$B:$C", "D1=12,B1=")>
    <InlineData("Worksheet Menu Bar/&Insert/&Rows", "Cancel", Nothing, "B2=22,B4=42")>
    <InlineData("Cell/&Delete...", "Shift cells left", "dDeleteColumns 'My Sheet'!$B$2:$C$3", "B2=24,B1=12,D2=")>
    <InlineData("Worksheet Menu Bar/&Edit/&Delete...", "Shift cells up", "dDeleteRange 'My Sheet'!$B$2:$C$3", "B2=42,A2=21,B4=")>
    <InlineData("Row/&Delete", "Entire row", "dDeleteRange 'My Sheet'!$2:$3", "A2=41,A3=")>
    <InlineData("Column/&Delete", "Entire column", "dDeleteColumns 'My Sheet'!$B:$C", "B1=14,C1=")>
    <InlineData("Cell/&Delete...", "Cancel", Nothing, "B2=22,D2=24")>
    Public Sub PartialSelection_AsksWithTheDialog(ByVal ButtonPath As String, ByVal Choice As String, ByVal Logged As String, ByVal Cells As String)
        Using H As New AddInHarness()
            Dim W As Excel.Workbook = H.App.Workbooks.Open(H.MakeBook("Partial.xlsx", Grid))
            Dim S As Excel.Worksheet = W.Worksheets("Sheet1")
            ' A name with a space makes the logged address quote the sheet, as 'My Sheet'!.
            S.Name = "My Sheet"
            ' Counting from here checks only the entries this one command adds.
            Dim Before As Integer = AddInHarness.Log(W).Count
            Dim Title As String = ""
            ' The answer is queued before the click because the dialog is modal and blocks Execute
            ' until the harness timer answers it.
            AddInHarness.Answer(Sub(F)
                                    Title = F.Text
                                    If Choice <> "Cancel" Then AddInHarness.AllControls(F).OfType(Of RadioButton)().Single(Function(R) R.Text.Replace("&", "") = Choice).Checked = True
                                    AddInHarness.ClickButton(F, If(Choice = "Cancel", "Cancel", "OK"))
                                End Sub)
            S.Range("B2:C3").Select()
            ' Every partial-selection command reports Excel's own command as cancelled, even when
            ' the dialog is cancelled.
            Assert.True(Menu(H, ButtonPath))
            Assert.Equal(If(ButtonPath.Contains("Delete"), "Delete", "Insert"), Title)
            Dim L As List(Of String) = AddInHarness.Log(W)
            Assert.Equal(Before + If(Logged Is Nothing, 0, 1), L.Count)
            If Logged IsNot Nothing Then Assert.Equal(Logged, L.Last())
            AssertCells(S, Cells)
        End Using
    End Sub

    ''' <summary>
    ''' A full block of the log goes on in the next block, and after the last block (column 246)
    ''' on a new log sheet; reading the log walks on to both.
    ''' </summary>
    <Fact>
    Public Sub Insert_WithTheLogBlockFull_LogsInTheNextBlockOrSheet()
        Using H As New AddInHarness()
            Dim W As Excel.Workbook = H.App.Workbooks.Open(H.MakeBook("Full.xlsx", Grid))
            Dim S As Excel.Worksheet = W.Worksheets("Sheet1")
            Dim L As Excel.Worksheet = W.Worksheets("SSALog")
            ' This fills the first block's first column down to row 65000, which the add-in treats
            ' as full.
            For R As Integer = 4 To 65000
                L.Cells(R, 1).Value = Now
            Next
            S.Range("2:2").Select()
            Menu(H, "Row/&Rows")
            ' The next block starts five columns on: its header "Date" is at F1 and the entry type
            ' at G2.
            Assert.Equal({"Date", "nInsertRange"}, {L.Cells(1, 6).Value, L.Cells(2, 7).Value})
            Assert.Equal("nInsertRange Sheet1!$2:$2", AddInHarness.Log(W).Last())
            ' Blocks start at columns 1, 6, 11 and so on up to 246 (1 + 5 * 49). Marking all of
            ' them used and filling column 246 leaves no room on SSALog.
            For C As Integer = 11 To 246 Step 5
                L.Cells(1, C).Value = "Date"
            Next
            For R As Integer = 2 To 65000
                L.Cells(R, 246).Value = Now
            Next
            Menu(H, "Row/&Rows")
            Dim L2 As Excel.Worksheet = W.Worksheets("SSALog_2")
            Assert.Equal({"Date", "nInsertRange"}, {L2.Cells(1, 1).Value, L2.Cells(2, 2).Value})
            ' Reading on from the last cell of the final block continues on the second log sheet.
            Dim N As Excel.Range = SpreadsheetAuditor.LogFns.GetNextLogEntry(L.Cells(65000, 246))
            Assert.Equal("SSALog_2!$A$2", N.Worksheet.Name & "!" & N.Address)
        End Using
    End Sub

    <Fact>
    Public Sub AfterTheTrial_TheMenusDoNothing()
        ' A first start installs the add-in and writes its registration file, which
        ' SetRegistrationDate then rewrites.
        Using H As New AddInHarness()
        End Using
        AddInHarness.SetRegistrationDate(11)
        Using H As New AddInHarness(FreshInstall:=False)
            Dim W As Excel.Workbook = H.App.Workbooks.Open(H.MakeBook("Trial.xlsx", Grid))
            Dim S As Excel.Worksheet = W.Worksheets("Sheet1")
            For Each P As String In {"Cell/Insert C&ells...", "Cell/&Delete...", "Row/&Rows", "Row/&Delete", "Column/&Columns", "Column/&Delete",
                                     "Worksheet Menu Bar/&Insert/&Rows", "Worksheet Menu Bar/&Insert/&Columns", "Worksheet Menu Bar/&Insert/Insert C&ells...", "Worksheet Menu Bar/&Edit/&Delete..."}
                ' Column paths get a whole column selected; the others get a whole row.
                S.Range(If(P.Contains("Column"), "B:B", "2:2")).Select()
                Menu(H, P)
            Next
            AssertCells(S, "A2=21,B1=12,D4=44")
            ' Nothing is logged, so the workbook has no log at all.
            Assert.Null(SpreadsheetAuditor.LogFns.GetLog(W))
        End Using
    End Sub
End Class
