Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports SpreadsheetAuditor
Imports XLImport
Imports Xunit

''' <summary>
''' Tests of the Overview and Compare ribbon buttons, driven through AddInHarness against a running
''' Excel; each test builds its own workbook in the harness folder and disposes the harness at the
''' end.
''' </summary>
Public Class OverviewTests
    ''' <summary>
    ''' Data, Calc and (unless left out) Report, formulas across them, the workbook name Total,
    ''' the sheet name Local, and links to Other.xlsx beside the book (its path written with /, as
    ''' this machine writes paths) and to a missing file.
    ''' </summary>
    Private Shared Function MakeBook(ByVal H As AddInHarness, ByVal Name As String, Optional ByVal WithReport As Boolean = True) As String
        ' Formulas are in R1C1 form. Total covers Data!A1:A2, and Local is Calc!B1, which holds 5.
        ' Calc!A1 reads Total and Data!B2, and Report!A1 reads Calc!A1 and Local, so references
        ' cross sheets, workbook names and sheet names. The cached 20 and 40 in column B match
        ' 10*2 and 20*2.
        Dim X As String = "<?xml version=""1.0""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet"">" &
            "<Names><NamedRange ss:Name=""Total"" ss:RefersTo=""=Data!R1C1:R2C1""/></Names>" &
            "<Worksheet ss:Name=""Data""><Table>" &
            "<Row><Cell><Data ss:Type=""Number"">10</Data></Cell><Cell ss:Formula=""=RC[-1]*2""><Data ss:Type=""Number"">20</Data></Cell><Cell><Data ss:Type=""String"">Label</Data></Cell></Row>" &
            "<Row><Cell><Data ss:Type=""Number"">20</Data></Cell><Cell ss:Formula=""=RC[-1]*2""><Data ss:Type=""Number"">40</Data></Cell></Row>" &
            "<Row><Cell ss:Formula=""='" & H.Folder & "/[Other.xlsx]Sheet1'!R1C1""/><Cell ss:Formula=""='\nowhere\[Missing.xlsx]Sheet1'!R1C1""/></Row>" &
            "</Table></Worksheet><Worksheet ss:Name=""Calc""><Names><NamedRange ss:Name=""Local"" ss:RefersTo=""=Calc!R1C2""/></Names><Table>" &
            "<Row><Cell ss:Formula=""=SUM(Total)+Data!R2C2""/><Cell><Data ss:Type=""Number"">5</Data></Cell></Row></Table></Worksheet>" &
            If(WithReport, "<Worksheet ss:Name=""Report""><Table><Row><Cell ss:Formula=""=Calc!R1C1*Local""/></Row></Table></Worksheet>", "") &
            "</Workbook>"
        ' The book is written into the harness folder, so a link written as H.Folder/[Other.xlsx]
        ' points beside it.
        Dim F As String = Path.Combine(H.Folder, Name)
        File.WriteAllText(F, X)
        Return F
    End Function

    Private Shared Function Overviews() As List(Of AuditorOverview)
        ' Windows are found among the application's open forms, so a test sees every
        ' AuditorOverview still open; Single then insists exactly one opened.
        Return Application.OpenForms.OfType(Of AuditorOverview)().ToList()
    End Function

    <Fact>
    Public Sub Overview_FromTheRibbon_OpensAtThePreferencesPlaceAndStoresItOnClose()
        Using H As New AddInHarness()
            Dim W As Excel.Workbook = H.App.Workbooks.Open(MakeBook(H, "Book.xlsx"))
            ' Other.xlsx is created only after the book is open but before Overview runs, so its
            ' link resolves to an existing file while Missing.xlsx does not; an empty file is
            ' enough.
            File.WriteAllText(Path.Combine(H.Folder, "Other.xlsx"), "")
            H.Button("Overview").PerformClick()
            Dim O As AuditorOverview = Overviews().Single()
            Assert.Equal("Auditing Book.xlsx", O.Text)
            Assert.Equal(New Rectangle(100, 100, 1000, 800), O.Bounds)
            Dim F As XLFile = O.FileCtrl.File
            ' Sheets come back in workbook order, and the count of 2 names is Total plus Calc's
            ' Local.
            Assert.Equal({"Data", "Calc", "Report"}, Enumerable.Range(0, F.SheetCount).Select(Function(i) F.Sheet(i).SheetName))
            Assert.Equal(2, F.RangeNames.Count)

            ' The links grid: the file's name, its path as the tooltip; a missing file is grey.
            Dim L As New SSAFileList With {.Width = 100, .FileNames = F.ExternalFileNames}
            ' One row for each external link: Other.xlsx first, then the missing file.
            Assert.Equal(2, L.Rows)
            Assert.Equal("Other.xlsx", L.Cell(0, 0).CellValue)
            ' The expected tooltip uses Path.Combine; this matches the slash-written path in the
            ' formula only because this machine joins paths with a slash.
            Assert.Equal(Path.Combine(H.Folder, "Other.xlsx"), CType(L.Cell(0, 0), GrayBoxGrid.SimpleCell).ToolTipText)
            ' Assert.Same needs the grid to hand back the shared Brushes instances, not new
            ' brushes of the same colour.
            Assert.Same(Brushes.Black, CType(L.Cell(0, 0), GrayBoxGrid.SimpleCell).Style.ForeColor)
            Assert.Same(Brushes.Gray, CType(L.Cell(1, 0), GrayBoxGrid.SimpleCell).Style.ForeColor)

            ' Columns sized from their one-letter header still fit the values below them.
            Dim S As New SSASheet With {.Sheet = F.Sheet(0)}
            Using Fnt As New Font(FontFamily.GenericSansSerif, 8)
                Assert.True(S.ColumnWidth(3) >= TextRenderer.MeasureText("Label", Fnt).Width, S.ColumnWidth(3).ToString())
            End Using

            ' The window is moved before Close so the stored values differ from the place it
            ' opened at.
            O.Bounds = New Rectangle(150, 120, 700, 500)
            O.Close()
            Dim P As New PreferencesFile
            ' A fresh PreferencesFile is loaded from disk, so the check proves that the bounds
            ' were written on close and not only kept in memory.
            P.Load(Path.Combine(AddInHarness.DataFolder, "SSAPrefs.gbp"))
            Assert.Equal({150, 120, 700, 500}, {P.OverviewLeft, P.OverviewTop, P.OverviewWidth, P.OverviewHeight})
        End Using
    End Sub

    ''' <summary>With unsaved changes the add-in asks to save first; only Yes opens the window.</summary>
    <Theory>
    <InlineData("Yes", True)>
    <InlineData("No", False)>
    <InlineData("Cancel", False)>
    Public Sub Overview_WithUnsavedChanges_AsksToSaveFirst(ByVal Reply As String, ByVal Opens As Boolean)
        Using H As New AddInHarness()
            Dim Book As String = MakeBook(H, "Book.xlsx")
            Dim W As Excel.Workbook = H.App.Workbooks.Open(Book)
            ' Editing A1 makes the book unsaved, which is what triggers the question.
            W.Worksheets("Data").Cells(1, 1).Value = 15
            ' The reply is queued before the click because the dialog appears during PerformClick.
            AddInHarness.AnswerWith(Reply)
            H.Button("Overview").PerformClick()
            ' All three checks follow the same flag. Only Yes opens the window, marks the book
            ' saved and writes the new value into the file as ">15<". No and Cancel leave all
            ' three false.
            Assert.Equal(Opens, Overviews().Count = 1)
            Assert.Equal(Opens, W.Saved)
            Assert.Equal(Opens, File.ReadAllText(Book).Contains(">15<"))
        End Using
    End Sub

    ''' <summary>When the export to the temporary file fails, no window opens and later saves are still logged.</summary>
    <Fact>
    Public Sub Overview_WhenTheExportFails_OpensNothingAndLaterSavesAreLogged()
        Using H As New AddInHarness()
            Dim W As Excel.Workbook = H.App.Workbooks.Open(MakeBook(H, "Book.xlsx"))
            Dim Tmp As String = Path.Combine(AddInHarness.DataFolder, "SSATemp.xml")
            ' A directory in place of the temporary export file makes the write fail; that is how
            ' the failure is forced.
            Directory.CreateDirectory(Tmp)
            ' OK dismisses the error message that the failed export raises.
            AddInHarness.AnswerWith("OK")
            H.Button("Overview").PerformClick()
            ' The directory is removed before the later save, so only the export was affected.
            Directory.Delete(Tmp)
            Assert.Empty(Overviews())
            ' DisplayAlerts being true shows that alerts were switched back on even though the
            ' export failed.
            Assert.True(H.App.DisplayAlerts)
            Dim Before As Integer = AddInHarness.Log(W).Count
            W.Worksheets("Data").Cells(1, 1).Value = 15
            W.UserSave(False)
            ' Exactly one new row after a user save shows that the save hook still logs after the
            ' failure.
            Assert.Equal(Before + 1, AddInHarness.Log(W).Count)
        End Using
    End Sub

    <Fact>
    Public Sub Compare_WithALoggedBackup_MarksChangesAndTakesTheInsertsLoggedSince()
        Using H As New AddInHarness()
            ' Opening a workbook without a log makes the first backup.
            Dim W As Excel.Workbook = H.App.Workbooks.Open(MakeBook(H, "Book.xlsx"))
            ' Waiting over a second keeps the backup's write date apart from the later edit and
            ' insert, because the compare takes logged inserts between the two files' write dates.
            Threading.Thread.Sleep(1100)
            Dim D As Excel.Worksheet = W.Worksheets("Data")
            ' B1 held the formula =RC[-1]*2 and now holds a constant, so its old value must be the
            ' backup's formula in A1 form.
            D.Cells(1, 2).Value = 99
            D.Range("2:2").Select()
            ' Inserting through the Row menu's Rows command is what puts "Data!$2:$2" into the
            ' change log.
            CType(H.App.CommandBars("Row").Controls("&Rows"), Microsoft.Office.Core.CommandBarButton).Execute()
            Dim Listed As New List(Of String)
            ' The handler records every entry of the file list and confirms with the default
            ' selection, which is the backup listed first.
            AddInHarness.Answer(Sub(Dlg)
                                    Listed.AddRange(AddInHarness.AllControls(Dlg).OfType(Of ListBox)().Single().Items.Cast(Of String)())
                                    AddInHarness.ClickButton(Dlg, "OK")
                                End Sub)
            ' Yes answers the save question, because the edits left the book unsaved.
            AddInHarness.AnswerWith("Yes")
            H.Button("Compare").PerformClick()
            Assert.Equal(2, Listed.Count)
            Assert.EndsWith("Book_Backup_1.xlsx", Listed(0))
            Assert.Equal("More Files...", Listed(1))

            Dim O As AuditorOverview = Overviews().Single()
            Assert.Equal("Comparing Book.xlsx to Book_Backup_1.xlsx", O.Text)
            Dim Sh As XLSheet = O.FileCtrl.File.Sheet(0)
            Assert.Equal("=A1*2", Sh.Cell(1, 2).OldValue)
            ' C1 ("Label") is unchanged, so it has no old value.
            Assert.Equal("", Sh.Cell(1, 3).OldValue)
            Dim Logged As XLChangeLog = O.FileCtrl.File.ChangeLog.GetInsertDeleteItems(O.FileCtrl.CompareFile.LastWriteDate, O.FileCtrl.File.LastWriteDate)
            Assert.Equal({"Data!$2:$2"}, Logged.Items.Select(Function(I) I.LogValue))
        End Using
    End Sub

    <Fact>
    Public Sub Compare_MoreFiles_AsksForAFileAndMarksTheSheetsAddedSince()
        Using H As New AddInHarness()
            ' The older book lacks Report, so Report is the one sheet added since.
            Dim Old As String = MakeBook(H, "Old.xlsx", WithReport:=False)
            Dim W As Excel.Workbook = H.App.Workbooks.Open(MakeBook(H, "Book.xlsx"))
            AddInHarness.Answer(Sub(Dlg)
                                    Dim L As ListBox = AddInHarness.AllControls(Dlg).OfType(Of ListBox)().Single()
                                    ' The last list entry is "More Files...", which leads to the
                                    ' file dialog answered next with the older book.
                                    L.SelectedIndex = L.Items.Count - 1
                                    AddInHarness.ClickButton(Dlg, "OK")
                                End Sub)
            AddInHarness.AnswerFile(Old)
            H.Button("Compare").PerformClick()
            Dim O As AuditorOverview = Overviews().Single()
            Assert.Equal("Comparing Book.xlsx to Old.xlsx", O.Text)
            Dim F As XLFile = O.FileCtrl.File
            Assert.Equal({False, False, True}, Enumerable.Range(0, 3).Select(Function(i) F.Sheet(i).wasInserted))

            ' The added sheet's title is framed in green also when the change log is drawn on it.
            Dim S As New SSASheet With {.Sheet = F.Sheet(2), .Width = 200, .Height = 100}
            ' The sheet is drawn with an empty change log, and pixel row 1 is scanned for
            ' LimeGreen to find the frame around the title.
            Using G As Graphics = O.CreateGraphics(), B As Bitmap = S.toBitMap(G, New XLChangeLog)
                Assert.Contains(Color.LimeGreen.ToArgb(), Enumerable.Range(0, B.Width).Select(Function(X) B.GetPixel(X, 1).ToArgb()))
            End Using
        End Using
    End Sub
End Class
