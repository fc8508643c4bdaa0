Imports System.IO
Imports XLImport
Imports Xunit

''' <summary>
''' Tests of the XLImport reader on files under data: sheets, cells, formulas, names, links,
''' references, comparison and the change log.
''' </summary>
Public Class XLImportTests
    Private Shared Function LoadBook(ByVal Name As String) As XLFile
        Dim F As New XLFile
        ' The second argument is the name the workbook is treated as having, so ShortFileName and
        ' bare link names come from "/books/…" rather than from the data folder.
        F.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", Name), "/books/" & Name.Replace(".xml", ".xlsx"))
        Return F
    End Function

    Private Shared Function Named(ByVal F As XLFile, ByVal Name As String) As XLRangeName
        ' First throws when no name matches, which fails the test.
        Return F.RangeNames.Cast(Of XLRangeName)().First(Function(N) N.RangeName = Name)
    End Function

    <Fact>
    Public Sub Load_ReadsSheetsCellsNamesAndLinks()
        Dim F As XLFile = LoadBook("Book.xml")
        Assert.False(F.hadErrors)
        Assert.Equal("Book.xlsx", F.ShortFileName)
        ' SSALog and SSALog_2 are left out; the order is the workbook's.
        Assert.Equal(2, F.SheetCount)
        Assert.Equal("Data", F.Sheet(0).SheetName)
        Assert.Equal("My Sheet", F.Sheet(1).SheetName)
        Dim D As XLSheet = F.Sheet(0)
        ' Without ss:Index a row or cell follows the previous one; with it, it jumps.
        Assert.Equal("Label", D.Cell(1, 3).Value)
        Assert.Equal("TRUE", D.Cell(1, 4).DisplayFormula)
        Assert.Equal("30", D.Cell(3, 1).Value)
        Assert.Equal("=SUM($1:$2)", D.Cell(5, 4).DisplayFormula)
        ' Positions without a cell return Nothing, not a blank cell.
        Assert.Null(D.Cell(4, 1))
        Assert.Null(D.Cell(5, 3))
        ' The last cell at row 6, column 5 sets both extents.
        Assert.Equal(6, D.Rows)
        Assert.Equal(5, D.Columns)
        Assert.True(D.Cell(6, 5).hasError)
        ' ss:ExpandedRowCount counts where it exceeds the cells.
        Assert.Equal(3, LoadBook("BookOld.xml").Sheet(0).Rows)
        ' Workbook-level names first, then the sheet-level ones.
        Assert.Equal({"Total", "Rate", "Local"}, F.RangeNames.Cast(Of XLRangeName)().Select(Function(N) N.RangeName).ToArray())
        Assert.Equal("=Data!$A$1:$A$3", Named(F, "Total").DisplayFormula)
        ' Workbook-level names belong to the file and sheet-level names to their sheet.
        Assert.Same(F, Named(F, "Total").ParentObject)
        Assert.Same(F.Sheet(1), Named(F, "Local").ParentObject)
        ' A bare file name is taken from the workbook's folder.
        Assert.Equal({"/tmp/dir/Other.xml", "/books/Linked.xml", "C:\dir\Win.xlsx"}, F.ExternalFileNames.Cast(Of String)().ToArray())
    End Sub

    <Theory>
    <InlineData(0, 1, 2, "=A1*2")>
    <InlineData(0, 3, 2, "=SUM($A$1:$A$3)")>
    <InlineData(0, 5, 2, "='My Sheet'!$C$2")>
    <InlineData(0, 6, 4, "=A1+B$1")>
    <InlineData(1, 1, 1, "=Data!B2")>
    <InlineData(0, 5, 1, "=Total*Rate")>
    <InlineData(0, 6, 1, "='/tmp/dir/[Other.xml]Sheet1'!$A$1")>
    <InlineData(0, 6, 2, "=[Linked.xml]Sheet1!$A$1")>
    <InlineData(0, 6, 3, "='C:\dir\[Win.xlsx]Sheet1'!$A$1")>
    Public Sub DisplayFormula_IsTheA1FormOfTheR1C1Formula(ByVal Sheet As Integer, ByVal Row As Integer, ByVal Col As Integer, ByVal Expected As String)
        ' Each case loads the book afresh, so no state is shared between cases.
        Assert.Equal(Expected, LoadBook("Book.xml").Sheet(Sheet).Cell(Row, Col).DisplayFormula)
    End Sub

    <Fact>
    Public Sub PrecedentsAndDependents_AcrossSheetsNamesAndFiles()
        Dim F As XLFile = LoadBook("Book.xml")
        Dim D As XLSheet = F.Sheet(0), M As XLSheet = F.Sheet(1)
        Dim Total As XLRangeName = Named(F, "Total"), Local As XLRangeName = Named(F, "Local")
        ' A range is one reference; its cells run from the top-left to the bottom-right corner.
        Dim Sum As XLCellRef = D.Cell(3, 2).Precedents(0)
        Assert.False(Sum.isCell)
        ' A multi-cell reference gives an ArrayList from toCell, whereas a one-cell reference
        ' gives the cell itself.
        Assert.Equal({D.Cell(1, 1), D.Cell(2, 1), D.Cell(3, 1)}, CType(Sum.toCell, ArrayList).ToArray())
        ' Whole rows reach over the sheet's columns; an empty corner is a blank cell of the sheet.
        Dim Rows As XLCellRef = D.Cell(5, 4).Precedents(0)
        Assert.True(Rows.isWholeRow)
        ' The rows $1:$2 span the sheet's 5 columns, and entry 6 is expected to be E2, the
        ' bottom-right corner.
        Dim Last As XLCell = CType(Rows.toCell, ArrayList)(6)
        Assert.Equal("E2", Last.Address.AddressA1())
        Assert.Same(D, Last.ParentSheet)
        ' Another sheet, through a name, another file.
        Dim Cross As XLCellRef = D.Cell(5, 2).Precedents(0)
        Assert.Equal("My Sheet", Cross.Sheet)
        Assert.Same(M.Cell(2, 3), Cross.toCell)
        Assert.Same(Total, CType(D.Cell(5, 1).Precedents(0), XLCellRef).toRangeName)
        Dim Ext As XLCellRef = D.Cell(6, 1).Precedents(0)
        Assert.Equal("/tmp/dir/Other.xml", Ext.File)
        ' A reference into another file resolves to no cell.
        Assert.Null(Ext.toCell)
        ' The inverse: cells, names and other sheets' cells, each once.
        Assert.Equal(New Object() {D.Cell(1, 2), D.Cell(3, 2), D.Cell(5, 4), D.Cell(6, 4), Total}, D.Cell(1, 1).Dependents.ToArray())
        Assert.Equal(New Object() {D.Cell(5, 2), Local}, M.Cell(2, 3).Dependents.ToArray())
        Assert.Equal(New Object() {M.Cell(1, 2)}, Local.Dependents.ToArray())
        Assert.Equal(New Object() {D.Cell(5, 4), M.Cell(1, 1)}, D.Cell(2, 2).Dependents.ToArray())
        ' Content marks.
        Assert.True(D.Cell(1, 2).hasConstant)
        Assert.False(D.Cell(3, 2).hasConstant)
        Assert.True(Named(F, "Rate").hasConstant)
        Assert.True(D.Cell(5, 2).hasExternalSheetRef)
        Assert.False(D.Cell(5, 1).hasExternalSheetRef)
        Assert.True(D.Cell(6, 1).hasExternalFileRef)
        ' Grouping: a range splits into its cells, a column of cells joins into a range.
        Assert.Equal({"Data!A1", "Data!A2", "Data!A3"}, CommonFns.UnCollapsePrecedents(D.Cell(3, 2).Precedents).Cast(Of XLCellRef)().Select(Function(R) R.AddressStringA1).ToArray())
        ' A1:A3 form one column and join into a range, while B1 stays alone, so there are 2
        ' groups.
        Dim G As ArrayList = CommonFns.CollapseDependents(New ArrayList({D.Cell(1, 1), D.Cell(2, 1), D.Cell(3, 1), D.Cell(1, 2)}))
        Assert.Equal(2, G.Count)
        Assert.Equal("Data!A1:A3", CType(G(0), XLCellRef).AddressStringA1)
    End Sub

    <Fact>
    Public Sub MatchingFormulas_AreTheOtherCellsWithTheSameR1C1Formula()
        Dim D As XLSheet = LoadBook("Book.xml").Sheet(0)
        ' The cell itself is left out; B1 and B2 share one R1C1 formula even though their A1 forms
        ' name different rows.
        Assert.Equal(New Object() {D.Cell(2, 2)}, D.MatchingFormulas(D.Cell(1, 2)).ToArray())
        Assert.Empty(D.MatchingFormulas(D.Cell(3, 2)))
        ' A constant has no formula, so nothing matches.
        Assert.Empty(D.MatchingFormulas(D.Cell(1, 1)))
    End Sub

    <Fact>
    Public Sub Compareto_MarksChangesAgainstTheOlderFile()
        Dim F As XLFile = LoadBook("Book.xml")
        F.Compareto(LoadBook("BookOld.xml"), False)
        Dim D As XLSheet = F.Sheet(0)
        Assert.False(D.wasInserted)
        Assert.True(F.Sheet(1).wasInserted)
        ' Unchanged: no marks, no old value.
        Assert.Equal("", D.Cell(3, 2).OldValue)
        ' Or evaluates all three marks, so any one of them fails the check.
        Assert.False(D.Cell(3, 2).FormulaChanged Or D.Cell(3, 2).ConstantChanged Or D.Cell(3, 2).wasInserted)
        Assert.True(D.Cell(1, 2).FormulaChanged)
        Assert.Equal("=A1*3", D.Cell(1, 2).OldValue)
        Assert.True(D.Cell(2, 1).ConstantChanged)
        Assert.False(D.Cell(2, 1).FormulaChanged)
        Assert.Equal("25", D.Cell(2, 1).OldValue)
        Assert.True(D.Cell(3, 1).wasInserted)
        Assert.True(F.Sheet(1).Cell(2, 3).wasInserted)
        Assert.True(Named(F, "Total").FormulaChanged)
        Assert.Equal("=Data!$A$1:$A$2", Named(F, "Total").OldValue)
        Assert.True(Named(F, "Rate").ConstantChanged)
        Assert.Equal("=0.04", Named(F, "Rate").OldValue)
        Assert.True(Named(F, "Local").wasInserted)
        ' Clearing resets both the old values and the insert marks.
        D.ClearAllAuditSettings()
        Assert.Equal("", D.Cell(1, 2).OldValue)
        Assert.False(D.Cell(3, 1).wasInserted)
    End Sub

    <Fact>
    Public Sub ChangeLog_ReadsBothFormsAndFindsEntries()
        Dim L As XLChangeLog = LoadBook("Book.xml").ChangeLog
        ' The log sheet of Book.xml holds 8 entries.
        Assert.Equal(8, L.Items.Count)
        ' A numeric type cell is the Ob form: the type's number.
        Dim Ob As XLChangeLogItem = L.Items(3)
        Assert.Equal(XLChangeLogItem.LogEntryType.dDeleteColumns, Ob.LogEntry)
        Assert.Equal(New Date(2026, 12, 11, 11, 0, 0), Ob.LogDate)
        Assert.Equal("bob", Ob.LogUser)
        ' A save, not the later backup; the newest of a type; Nothing when there is none.
        Assert.Equal(New Date(2026, 12, 12, 12, 0, 0), L.GetLastSaveEvent().LogDate)
        Assert.Equal("/backups/Book_2.xlsx", L.GetLastOf(XLChangeLogItem.LogEntryType.bBackUp).LogValue)
        Assert.Null(L.GetLastOf(XLChangeLogItem.LogEntryType.sSaveAs))
        Assert.Null(New XLChangeLog().GetLastSaveEvent())
        ' Inserts and deletes between the dates, bounds included.
        Dim Span As XLChangeLog = L.GetInsertDeleteItems(#12/10/2026 10:00:00 AM#, #12/14/2026#)
        Assert.Equal({"Data!$3:$4", "'My Sheet'!$B:$C", "Data!$A$1:$B$2,Data!$D$4"}, Span.Items.Select(Function(I) I.LogValue).ToArray())
        ' The open entry counts as the last save when no save follows it.
        Dim Open As New XLChangeLog
        Open.Add(L.Items(0))
        Open.Add(L.Items(1))
        ' With only the open entry and the one after it, the open entry is returned as the last
        ' save.
        Assert.Same(L.Items(0), Open.GetLastSaveEvent())
    End Sub

    <Fact>
    Public Sub TypeString_RoundTripsEveryWrittenType()
        For Each T As XLChangeLogItem.LogEntryType In [Enum].GetValues(GetType(XLChangeLogItem.LogEntryType))
            Dim Written As New XLChangeLogItem(Now, T, "v", "u")
            ' Every type is written as a name, never as a number.
            Assert.False(IsNumeric(Written.TypeString))
            Dim Read As New XLChangeLogItem With {.TypeString = Written.TypeString}
            Assert.Equal(T, Read.LogEntry)
            ' The numeric form maps to the same name, so both log forms read back alike.
            Dim Ob As New XLChangeLogItem With {.ObType = Written.ObType}
            Assert.Equal(Written.TypeString, Ob.TypeString)
        Next
        Dim Item As New XLChangeLogItem
        ' Setting a numeric string as the type is rejected with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() Item.TypeString = "42")
    End Sub

    <Fact>
    Public Sub ToObject_GivesTheLoggedRange()
        Dim F As XLFile = LoadBook("Book.xml")
        Dim L As List(Of XLChangeLogItem) = F.ChangeLog.Items
        Dim T As FormulaTranslator = F.Sheet(0).Translator
        ' The sheet's translator turns the logged text into a reference: rows 3 to 4 here, and
        ' columns B to C (2 to 3) in the next entry.
        Dim Rows As XLCellRef = L(2).toObject(T)
        Assert.Equal("Data", Rows.Sheet)
        Assert.True(Rows.isWholeRow)
        Assert.Equal(3, Rows.StartAddress.Row)
        Assert.Equal(4, Rows.EndAddress.Row)
        Dim Cols As XLCellRef = L(3).toObject(T)
        Assert.Equal("My Sheet", Cols.Sheet)
        Assert.True(Cols.isWholeColumn)
        Assert.Equal(2, Cols.StartAddress.Column)
        Assert.Equal(3, Cols.EndAddress.Column)
        ' Several areas: the first.
        Dim Area As XLCellRef = L(6).toObject(T)
        Assert.False(Area.isWholeRow Or Area.isWholeColumn)
        Assert.Equal("B2", Area.EndAddress.AddressA1())
        ' Entry 7 gives Nothing, and entry 4 gives an object that is not a cell reference.
        Assert.Null(L(7).toObject(T))
        Assert.IsNotType(Of XLCellRef)(L(4).toObject(T))
    End Sub

    <Fact>
    Public Sub Load_ThrowsOnAnUnreadableFileAndLogsSkippedParts()
        ' A random folder under the temp path keeps test runs apart, and Finally removes it.
        Dim Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Dir)
        Try
            Dim Bad As String = Path.Combine(Dir, "bad.xml")
            File.WriteAllText(Bad, "<html/>")
            ' Both a non-workbook file and a missing file throw from Load.
            Assert.ThrowsAny(Of Exception)(Sub() Call New XLFile().Load(Bad, Bad))
            Assert.ThrowsAny(Of Exception)(Sub() Call New XLFile().Load(Path.Combine(Dir, "none.xml"), Bad))
            Dim Part As String = Path.Combine(Dir, "part.xml")
            ' "x" cannot be read as a Number, so that cell is skipped and logged by its R1C1
            ' place, while the next cell is still read at column 2.
            File.WriteAllText(Part, "<Workbook xmlns='urn:schemas-microsoft-com:office:spreadsheet' xmlns:ss='urn:schemas-microsoft-com:office:spreadsheet'>" &
                "<Worksheet ss:Name='S'><Table><Row><Cell><Data ss:Type='Number'>x</Data></Cell><Cell><Data ss:Type='Number'>2</Data></Cell></Row></Table></Worksheet></Workbook>")
            Dim F As New XLFile With {.ErrorFile = Path.Combine(Dir, "SSAError.log")}
            F.Load(Part, Part)
            Assert.True(F.hadErrors)
            Assert.Null(F.Sheet(0).Cell(1, 1))
            Assert.Equal("2", F.Sheet(0).Cell(1, 2).Value)
            Assert.Contains("S!R1C1", File.ReadAllText(F.ErrorFile))
            ' Never throws, also without an error file.
            Dim E As New ErrorHandler("", "where", "message", "", False)
        Finally
            ' The recursive delete also removes the error log written inside the folder.
            Directory.Delete(Dir, True)
        End Try
    End Sub
End Class
