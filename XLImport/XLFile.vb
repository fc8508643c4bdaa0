Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' A workbook read from an "XML Spreadsheet 2003" file (SpreadsheetML), as Excel's
''' SaveAs xlXMLSpreadsheet writes it: sheets, cells, names, links and the change log.
''' </summary>
Public Class XLFile
    Private ReadOnly lclSheets As New List(Of XLSheet)
    Private ReadOnly lclNames As New Dictionary(Of String, XLRangeName)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly lclTranslator As New FormulaTranslator
    Private lclFolder As String = ""
    Private Shared ReadOnly LogSheet As New Regex("^SSALog(_\d+)?$")

    Public Property LastWriteDate As Date
    ''' <summary>Where problems met while loading are written; "" for nowhere.</summary>
    Public Property ErrorFile As String = ""
    ''' <summary>True when Load skipped a part it could not read (each written to ErrorFile).</summary>
    Public Property hadErrors As Boolean
    ''' <summary>The file name of the original workbook, with its extension.</summary>
    Public Property ShortFileName As String = ""
    ''' <summary>The workbook-level names, then the sheet-level names, as XLRangeName.</summary>
    Public Property RangeNames As New ArrayList
    ''' <summary>The full paths of the workbooks the formulas link to, as String.</summary>
    Public Property ExternalFileNames As New ArrayList
    ''' <summary>The entries of the SSALog, SSALog_2, ... sheets.</summary>
    Public Property ChangeLog As New XLChangeLog

    ''' <summary>The number of sheets, the log sheets left out.</summary>
    Public ReadOnly Property SheetCount As Integer
        Get
            Return lclSheets.Count
        End Get
    End Property

    ''' <summary>The sheet at a 0-based index, in workbook order.</summary>
    Public ReadOnly Property Sheet(ByVal index As Integer) As XLSheet
        Get
            Return lclSheets(index)
        End Get
    End Property

    ''' <summary>
    ''' Reads the whole file tmpXmlFile; originalFileName is the workbook's real path (it gives
    ''' ShortFileName and the folder of links given by a bare file name). Throws when the file
    ''' cannot be read.
    ''' </summary>
    Public Sub Load(ByVal tmpXmlFile As String, ByVal originalFileName As String)
        Dim Wb As XElement
        Using St As IO.Stream = IO.File.OpenRead(tmpXmlFile)
            Wb = XDocument.Load(St).Root
        End Using
        If Wb.Name.LocalName <> "Workbook" Then Throw New IO.InvalidDataException(tmpXmlFile & " is not an XML Spreadsheet 2003 file.")
        ShortFileName = originalFileName.Substring(originalFileName.LastIndexOfAny("/\".ToCharArray()) + 1)
        lclFolder = originalFileName.Substring(0, originalFileName.Length - ShortFileName.Length)

        Dim Logs As New Dictionary(Of String, XLSheet)
        Dim SheetNames As New List(Of XLRangeName)
        For Each Ws As XElement In Kids(Wb, "Worksheet")
            Dim S As New XLSheet With {.SheetName = Att(Ws, "Name"), .Translator = lclTranslator}
            ReadSheet(S, Ws)
            If LogSheet.IsMatch(S.SheetName) Then
                Logs(S.SheetName) = S
            Else
                lclSheets.Add(S)
                For Each N As XElement In Kids(Kid(Ws, "Names"), "NamedRange")
                    SheetNames.Add(AddName(N, S, S.Names))
                Next
            End If
        Next
        For Each N As XElement In Kids(Kid(Wb, "Names"), "NamedRange")
            RangeNames.Add(AddName(N, Me, lclNames))
        Next
        RangeNames.AddRange(SheetNames)
        ReadLog(Logs)

        For Each S As XLSheet In lclSheets
            For Each C As XLCell In S.CellList
                If C.Formula <> "" Then Link(C, S, C.Address.Row, C.Address.Column)
            Next
        Next
        For Each N As XLRangeName In RangeNames
            Link(N, TryCast(N.ParentObject, XLSheet), 1, 1)
        Next
    End Sub

    Private Sub ReadSheet(ByVal S As XLSheet, ByVal Ws As XElement)
        Dim T As XElement = Kid(Ws, "Table")
        If T Is Nothing Then Return
        S.Rows = Val(Att(T, "ExpandedRowCount"))
        S.Columns = Val(Att(T, "ExpandedColumnCount"))
        Dim R As Integer = 0
        For Each RowE As XElement In Kids(T, "Row")
            R = Index(RowE, R)
            Dim C As Integer = 0
            For Each CellE As XElement In Kids(RowE, "Cell")
                C = Index(CellE, C)
                Try
                    ReadCell(S, CellE, R, C)
                Catch ex As Exception
                    Fail("XLFile.Load", ex.Message, S.SheetName & "!R" & R & "C" & C)
                End Try
                C += Val(Att(CellE, "MergeAcross"))
            Next
            R += Val(Att(RowE, "Span"))
        Next
    End Sub

    ''' <summary>A cell with a formula or a non-empty value becomes an XLCell.</summary>
    Private Sub ReadCell(ByVal S As XLSheet, ByVal CellE As XElement, ByVal R As Integer, ByVal C As Integer)
        Dim F As String = Att(CellE, "Formula")
        Dim D As XElement = Kid(CellE, "Data")
        If F Is Nothing AndAlso (D Is Nothing OrElse D.Value = "") Then Return
        Dim X As New XLCell With {.ParentSheet = S, .Address = New XLAddress(R, C), .Formula = If(F, "")}
        If D IsNot Nothing Then
            Dim T As String = D.Value
            Select Case Att(D, "Type")
                Case "Number"
                    X.Raw = Double.Parse(T, CultureInfo.InvariantCulture)
                Case "Boolean"
                    X.Raw = (T = "1")
                    T = If(T = "1", "TRUE", "FALSE")
                Case "DateTime"
                    X.Raw = Date.Parse(T, CultureInfo.InvariantCulture)
                    T = X.Raw.ToString()
                Case "Error"
                    X.Raw = T
                    X.hasError = True
                Case Else
                    X.Raw = T
            End Select
            X.Value = T
            X.DisplayFormula = T
        End If
        S.Add(X)
    End Sub

    Private Function AddName(ByVal E As XElement, ByVal Parent As Object, ByVal Dict As Dictionary(Of String, XLRangeName)) As XLRangeName
        Dim N As New XLRangeName With {.RangeName = Att(E, "Name"), .ParentObject = Parent, .Formula = If(Att(E, "RefersTo"), "=")}
        N.DisplayFormula = N.Formula
        Dict(N.RangeName) = N
        Return N
    End Function

    ''' <summary>
    ''' Reads the log in the order the add-in writes it: blocks of Date, Type, Value, User at
    ''' columns 1, 6, ... 251, rows 2 to 65000, then SSALog_2 and on; it ends at the first blank
    ''' date. A numeric type is the Ob form.
    ''' </summary>
    Private Sub ReadLog(ByVal Logs As Dictionary(Of String, XLSheet))
        Dim S As XLSheet = Nothing
        Dim Name As String = "SSALog"
        Dim N As Integer = 1
        While Logs.TryGetValue(Name, S)
            For Col As Integer = 1 To 251 Step 5
                For Row As Integer = 2 To 65000
                    If S.Cell(Row, Col) Is Nothing Then Return
                    Dim LI As New XLChangeLogItem
                    Try
                        Dim D As Object = RawAt(S, Row, Col)
                        LI.LogDate = If(TypeOf D Is Double, Date.FromOADate(D), CDate(D))
                        Dim T As Object = RawAt(S, Row, Col + 1)
                        If IsNumeric(T) Then LI.ObType = CInt(T) Else LI.TypeString = T
                        LI.LogValue = RawAt(S, Row, Col + 2) & ""
                        LI.LogUser = RawAt(S, Row, Col + 3) & ""
                    Catch ex As Exception
                        Fail("XLFile.Load", ex.Message, Name & "!R" & Row & "C" & Col)
                    End Try
                    ChangeLog.Add(LI)
                Next
            Next
            N += 1
            Name = "SSALog_" & N
        End While
    End Sub

    Private Shared Function RawAt(ByVal S As XLSheet, ByVal Row As Integer, ByVal Col As Integer) As Object
        Dim C As XLCell = S.Cell(Row, Col)
        Return If(C Is Nothing, Nothing, C.Raw)
    End Function

    ''' <summary>
    ''' Translates Item's formula and joins it to what it refers to: its Precedents, and the
    ''' Dependents of the cells and names it refers to. Own is the item's sheet (Nothing for a
    ''' workbook-level name).
    ''' </summary>
    Private Sub Link(ByVal Item As XLAuditItem, ByVal Own As XLSheet, ByVal Row As Integer, ByVal Col As Integer)
        Dim Refs As New ArrayList
        Try
            Item.DisplayFormula = lclTranslator.Translate(Item, Row, Col, Refs)
        Catch ex As Exception
            Fail("XLFile.Load", ex.Message, Item.Formula)
            Return
        End Try
        For Each R As XLCellRef In Refs
            R.Parent = Item
            If R.File <> "" Then
                If R.File.IndexOfAny("/\".ToCharArray()) < 0 Then R.File = lclFolder & R.File
                If Not ExternalFileNames.Contains(R.File) Then ExternalFileNames.Add(R.File)
                Item.hasExternalFileRef = True
            ElseIf R.RangeName <> "" Then
                R.toRangeName = FindName(R.RangeName, If(R.Sheet = "", Own, FindSheet(R.Sheet)))
                If R.toRangeName Is Nothing Then Continue For
                AddDependent(R.toRangeName, Item)
            Else
                R.SheetObj = If(R.Sheet = "", Own, FindSheet(R.Sheet))
                If Own IsNot Nothing AndAlso R.SheetObj IsNot Own Then Item.hasExternalSheetRef = True
                For Each C As XLCell In R.ExistingCells()
                    AddDependent(C, Item)
                Next
            End If
            Item.Precedents.Add(R)
        Next
        If TypeOf Item Is XLRangeName AndAlso Item.Precedents.Count = 0 Then Item.hasConstant = True
    End Sub

    Private Shared Sub AddDependent(ByVal Target As XLAuditItem, ByVal Item As XLAuditItem)
        Dim D As ArrayList = Target.Dependents
        If D.Count = 0 OrElse D(D.Count - 1) IsNot Item Then D.Add(Item)
    End Sub

    Friend Function FindSheet(ByVal Name As String) As XLSheet
        Return lclSheets.FirstOrDefault(Function(S) String.Equals(S.SheetName, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The sheet-level name of Scope, else the workbook-level name; Nothing when none.</summary>
    Private Function FindName(ByVal Name As String, ByVal Scope As XLSheet) As XLRangeName
        Dim N As XLRangeName = Nothing
        If Scope IsNot Nothing AndAlso Scope.Names.TryGetValue(Name, N) Then Return N
        lclNames.TryGetValue(Name, N)
        Return N
    End Function

    ''' <summary>
    ''' Marks this file against the older file other: sheets by name, cells by address, names by
    ''' name and scope (see XLAuditItem.CompareWith). useInsertDeleteEvents is not used: cells are
    ''' matched by address alone.
    ''' </summary>
    Public Sub Compareto(ByVal other As XLFile, ByVal useInsertDeleteEvents As Boolean)
        For Each S As XLSheet In lclSheets
            Dim O As XLSheet = other.FindSheet(S.SheetName)
            S.wasInserted = O Is Nothing
            For Each C As XLCell In S.CellList
                C.CompareWith(If(O Is Nothing, Nothing, O.Cell(C.Address.Row, C.Address.Column)))
            Next
        Next
        For Each N As XLRangeName In RangeNames
            Dim Scope As XLSheet = TryCast(N.ParentObject, XLSheet)
            If Scope IsNot Nothing Then Scope = other.FindSheet(Scope.SheetName)
            Dim M As XLRangeName = Nothing
            If Scope IsNot Nothing Then
                Scope.Names.TryGetValue(N.RangeName, M)
            ElseIf TypeOf N.ParentObject Is XLFile Then
                other.lclNames.TryGetValue(N.RangeName, M)
            End If
            N.CompareWith(M)
        Next
    End Sub

    Private Sub Fail(ByVal Where As String, ByVal Message As String, ByVal Detail As String)
        Dim E As New ErrorHandler(ErrorFile, Where, Message, Detail, False)
        hadErrors = True
    End Sub

    Private Shared Function Kids(ByVal E As XElement, ByVal Name As String) As IEnumerable(Of XElement)
        If E Is Nothing Then Return Enumerable.Empty(Of XElement)()
        Return E.Elements().Where(Function(X) X.Name.LocalName = Name)
    End Function

    Private Shared Function Kid(ByVal E As XElement, ByVal Name As String) As XElement
        Return Kids(E, Name).FirstOrDefault()
    End Function

    ''' <summary>The attribute of that local name (ss: or no prefix), or Nothing.</summary>
    Private Shared Function Att(ByVal E As XElement, ByVal Name As String) As String
        Dim A As XAttribute = E.Attributes().FirstOrDefault(Function(X) X.Name.LocalName = Name)
        Return If(A Is Nothing, Nothing, A.Value)
    End Function

    ''' <summary>ss:Index when given, else the next after Prev.</summary>
    Private Shared Function Index(ByVal E As XElement, ByVal Prev As Integer) As Integer
        Dim I As String = Att(E, "Index")
        Return If(I Is Nothing, Prev + 1, CInt(I))
    End Function
End Class
