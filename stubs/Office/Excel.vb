' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel), the real library cannot be had here.
' Workbooks are read and written as XML Spreadsheet 2003 files whatever their extension; no formula is computed.
Imports System.Globalization
Imports System.IO
Imports <xmlns="urn:schemas-microsoft-com:office:spreadsheet">
Imports <xmlns:ss="urn:schemas-microsoft-com:office:spreadsheet">
Imports <xmlns:o="urn:schemas-microsoft-com:office:office">
Imports <xmlns:x="urn:schemas-microsoft-com:office:excel">

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlWorkbookNormal = -4143
        xlSYLK = 2
        xlCSV = 6
        xlDIF = 9
        xlTemplate = 17
        xlAddIn = 18
        xlTextMac = 19
        xlTextWindows = 20
        xlTextMSDOS = 21
        xlCSVMac = 22
        xlCSVMSDOS = 24
        xlTextPrinter = 36
        xlExcel5 = 39
        xlUnicodeText = 42
        xlHtml = 44
        xlWebArchive = 45
        xlXMLSpreadsheet = 46
        xlExcel12 = 50
        xlOpenXMLWorkbook = 51
        xlOpenXMLWorkbookMacroEnabled = 52
        xlOpenXMLTemplateMacroEnabled = 53
        xlOpenXMLTemplate = 54
        xlOpenXMLAddIn = 55
        xlExcel8 = 56
        xlOpenDocumentSpreadsheet = 60
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
        xlSheetVeryHidden = 2
    End Enum

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
        xlShiftToRight = -4161
    End Enum

    Public Enum XlDeleteShiftDirection
        xlShiftToLeft = -4159
        xlShiftUp = -4162
    End Enum

    Public Class Application
        Public Event WorkbookOpen(ByVal Wb As Workbook)
        Public Event WorkbookBeforeSave(ByVal Wb As Workbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)
        Public Event WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean)

        ''' <summary>
        ''' Fixed here; Excel reports the version actually installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "14.0"
        ''' <summary>
        ''' Taken from the Windows account name; Excel's UserName is the name set in its own
        ''' options.
        ''' </summary>
        Public Property UserName As String = Environment.UserName
        Public Property DisplayAlerts As Boolean = True
        Public Property StatusBar As Object
        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property CommandBars As New Core.CommandBars

        Public Sub New()
            Workbooks = New Workbooks(Me)
            CommandBars.List.AddRange({
                New Core.CommandBar("Worksheet Menu Bar",
                    New Core.CommandBarPopup("&Insert", Btn("&Rows"), Btn("&Columns"), Btn("Insert C&ells..."), Btn("&Worksheet")),
                    New Core.CommandBarPopup("&Edit", Btn("&Delete..."))),
                New Core.CommandBar("Cell", Btn("Insert C&ells..."), Btn("&Delete...")),
                New Core.CommandBar("Column", Btn("&Columns"), Btn("&Delete")),
                New Core.CommandBar("Row", Btn("&Rows"), Btn("&Delete"))})
        End Sub

        Private Shared Function Btn(ByVal caption As String) As Core.CommandBarButton
            Return New Core.CommandBarButton(caption)
        End Function

        ''' <summary>The workbook opened or made last that is still open.</summary>
        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                ' The last entry of the list, so closing it makes the previously opened workbook
                ' active; in Excel it is the workbook whose window is active.
                Return Workbooks.List.LastOrDefault()
            End Get
        End Property

        ''' <summary>The selected range of the active sheet (A1 until something is selected).</summary>
        Public ReadOnly Property Selection As Object
            Get
                If ActiveWorkbook Is Nothing Then Return Nothing
                Dim s As Worksheet = ActiveWorkbook.ActiveSheet
                Return If(s.Selection, s.Cells(1, 1))
            End Get
        End Property

        Public ReadOnly Property FileDialog(ByVal fileDialogType As Core.MsoFileDialogType) As Core.FileDialog
            Get
                Return New Core.FileDialog(fileDialogType)
            End Get
        End Property

        Friend Sub OnOpen(ByVal wb As Workbook)
            RaiseEvent WorkbookOpen(wb)
        End Sub

        ''' <summary>Raises WorkbookBeforeSave; True when a handler cancelled.</summary>
        Friend Function OnBeforeSave(ByVal wb As Workbook, ByVal saveAsUI As Boolean) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WorkbookBeforeSave(wb, saveAsUI, cancel)
            Return cancel
        End Function

        Friend Function OnBeforeClose(ByVal wb As Workbook) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WorkbookBeforeClose(wb, cancel)
            Return cancel
        End Function
    End Class

    Public Class Workbooks
        Implements IEnumerable
        Private ReadOnly App As Application
        Private Made As Integer
        Friend ReadOnly List As New List(Of Workbook)

        Friend Sub New(ByVal app As Application)
            Me.App = app
        End Sub

        ''' <summary>Reads the file, adds the workbook (it becomes active) and raises WorkbookOpen.</summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
            ' UpdateLinks is ignored, and opening a file already open adds a second workbook,
            ' while Excel will not hold two open workbooks of the same name.
            Dim wb As New Workbook(App, Workbook.Full(Filename), [ReadOnly] IsNot Nothing AndAlso CBool([ReadOnly]))
            List.Add(wb)
            App.OnOpen(wb)
            Return wb
        End Function

        ''' <summary>A new, never saved workbook "BookN" with one empty sheet; it becomes active.</summary>
        Public Function Add() As Workbook
            Made += 1
            Dim wb As New Workbook(App, "Book" & Made, False)
            List.Add(wb)
            Return wb
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>An error value of a cell (#DIV/0! and so on); its text is the error.</summary>
    Friend NotInheritable Class CellError
        Private ReadOnly Text As String

        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Friend NotInheritable Class CellData
        Public Value As Object
        Public Formula As String
    End Class

    Public Class Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly List As New List(Of Worksheet)
        Friend ReadOnly Names As New List(Of XElement)
        Friend Active As Worksheet
        Private ReadOnly Props As New Core.DocumentProperties
        Private mFullName As String
        Private mReadOnly As Boolean
        Private mSaved As Boolean = True
        Private mFormat As XlFileFormat = XlFileFormat.xlOpenXMLWorkbook
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>Reads fileName, or makes a new workbook of that name when it has no folder.</summary>
        Friend Sub New(ByVal app As Application, ByVal fileName As String, ByVal isReadOnly As Boolean)
            Me.App = app
            mFullName = fileName
            mReadOnly = isReadOnly
            If Path.GetDirectoryName(fileName) = "" Then
                List.Add(New Worksheet(Me, "Sheet1"))
                Props.Values("Author") = app.UserName
                Props.Values("Creation Date") = Now
            Else
                Load(fileName)
                mFormat = FormatOf(fileName)
            End If
            ' Excel opens on the sheet that was active when saved; here it is the first visible
            ' sheet, or the first sheet when all are hidden.
            Active = If(List.FirstOrDefault(Function(s) s.Visible = XlSheetVisibility.xlSheetVisible), List(0))
        End Sub

        Public ReadOnly Property FullName As String
            Get
                Return mFullName
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Path.GetFileName(mFullName)
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return mReadOnly
            End Get
        End Property

        ''' <summary>False after any change, True after a save.</summary>
        Public ReadOnly Property Saved As Boolean
            Get
                Return mSaved
            End Get
        End Property

        ''' <summary>No passwords or protection here: always False.</summary>
        Public ReadOnly Property HasPassword As Boolean
        Public ReadOnly Property ProtectStructure As Boolean

        Public ReadOnly Property FileFormat As XlFileFormat
            Get
                Return mFormat
            End Get
        End Property

        Public ReadOnly Property BuiltinDocumentProperties As Object
            Get
                Return Props
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return Active
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        Friend Sub Changed()
            mSaved = False
        End Sub

        ''' <summary>Raises WorkbookBeforeSave (SaveAsUI False) and, unless cancelled, writes the file.</summary>
        Public Sub Save()
            If App.OnBeforeSave(Me, False) Then Return
            Write(mFullName, False)
        End Sub

        ''' <summary>Raises WorkbookBeforeSave and, unless cancelled, writes Filename; the workbook is then that file.</summary>
        Public Sub SaveAs(ByVal Filename As Object, Optional ByVal FileFormat As Object = Nothing)
            If App.OnBeforeSave(Me, False) Then Return
            SaveTo(CStr(Filename), FileFormat)
        End Sub

        ''' <summary>Writes a copy; the workbook itself does not change.</summary>
        Public Sub SaveCopyAs(ByVal Filename As Object)
            Write(Full(CStr(Filename)), True)
        End Sub

        ''' <summary>Raises WorkbookBeforeClose and, unless cancelled, closes (saving only for SaveChanges True).</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)
            ' With SaveChanges omitted, a changed workbook is closed unsaved where Excel would ask
            ' the user; Filename and RouteWorkbook are ignored.
            If App.OnBeforeClose(Me) Then Return
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            App.Workbooks.List.Remove(Me)
        End Sub

        ''' <summary>
        ''' The user's Save (SaveAsUI False) or Save As in Excel's window: raises WorkbookBeforeSave and,
        ''' unless cancelled, writes the file, asking for a name on Save As or when never saved.
        ''' </summary>
        Public Sub UserSave(ByVal SaveAsUI As Boolean)
            ' No such member exists on Excel's Workbook; a name with no folder counts as never
            ' saved, so handlers get SaveAsUI True for it as for Save As.
            SaveAsUI = SaveAsUI OrElse Path.GetDirectoryName(mFullName) = ""
            If App.OnBeforeSave(Me, SaveAsUI) Then Return
            If Not SaveAsUI Then
                Write(mFullName, False)
                Return
            End If
            Dim d As Core.FileDialog = App.FileDialog(Core.MsoFileDialogType.msoFileDialogSaveAs)
            d.InitialFileName = mFullName
            If d.Show() = -1 Then SaveTo(d.SelectedItems(1), Nothing)
        End Sub

        ''' <summary>A write that fails leaves the workbook as it was.</summary>
        Private Sub SaveTo(ByVal fileName As String, ByVal format As Object)
            Dim name As String = Full(fileName)
            Write(name, False)
            mFullName = name
            ' A FileFormat argument only changes what FileFormat reports afterwards, not the
            ' content Write produces.
            mFormat = If(format Is Nothing, FormatOf(name), CType(format, XlFileFormat))
            mReadOnly = False
        End Sub

        ''' <summary>The full path, with "\" read as the folder separator where "/" is.</summary>
        Friend Shared Function Full(ByVal fileName As String) As String
            If Path.DirectorySeparatorChar = "/"c Then fileName = fileName.Replace("\"c, "/"c)
            Return Path.GetFullPath(fileName)
        End Function

        Private Shared Function FormatOf(ByVal fileName As String) As XlFileFormat
            Select Case Path.GetExtension(fileName).ToLowerInvariant()
                Case ".xls" : Return XlFileFormat.xlExcel8
                Case ".xlsm" : Return XlFileFormat.xlOpenXMLWorkbookMacroEnabled
                Case ".xlsb" : Return XlFileFormat.xlExcel12
                Case ".xml" : Return XlFileFormat.xlXMLSpreadsheet
                Case ".xltx" : Return XlFileFormat.xlOpenXMLTemplate
                Case ".xltm" : Return XlFileFormat.xlOpenXMLTemplateMacroEnabled
                Case ".xlt" : Return XlFileFormat.xlTemplate
                Case ".htm", ".html" : Return XlFileFormat.xlHtml
                Case ".mht", ".mhtml" : Return XlFileFormat.xlWebArchive
                Case ".ods" : Return XlFileFormat.xlOpenDocumentSpreadsheet
                Case ".csv" : Return XlFileFormat.xlCSV
                Case ".txt" : Return XlFileFormat.xlTextWindows
                Case Else : Return XlFileFormat.xlOpenXMLWorkbook
            End Select
        End Function

        ''' <summary>Writes the workbook as XML Spreadsheet 2003, stamping Last Author and Last Save Time.</summary>
        Private Sub Write(ByVal fileName As String, ByVal copy As Boolean)
            Dim kept As New Dictionary(Of String, Object)(Props.Values, StringComparer.OrdinalIgnoreCase)
            Dim p As Dictionary(Of String, Object) = Props.Values
            If Not p.ContainsKey("Author") Then p("Author") = App.UserName
            If Not p.ContainsKey("Creation Date") Then p("Creation Date") = Now
            p("Last Author") = App.UserName
            p("Last Save Time") = Now
            ' Only the four document properties, names, cell values, formulas and sheet visibility
            ' are written; styles, column widths and the other sheet options Excel would write are
            ' dropped.
            Dim doc As XDocument =
                <?xml version="1.0"?>
                <?mso-application progid="Excel.Sheet"?>
                <Workbook>
                    <o:DocumentProperties>
                        <o:Author><%= p("Author") %></o:Author>
                        <o:LastAuthor><%= p("Last Author") %></o:LastAuthor>
                        <o:Created><%= Iso(p("Creation Date")) %></o:Created>
                        <o:LastSaved><%= Iso(p("Last Save Time")) %></o:LastSaved>
                    </o:DocumentProperties>
                    <%= NamesXml(Names) %>
                    <%= From s In List Select
                        <Worksheet ss:Name=<%= s.Name %>>
                            <%= NamesXml(s.Names) %>
                            <Table ss:ExpandedColumnCount=<%= s.Data.Keys.Select(Function(k) k And &HFFFF).DefaultIfEmpty(1).Max() %>
                                ss:ExpandedRowCount=<%= s.Data.Keys.Select(Function(k) k >> 16).DefaultIfEmpty(1).Max() %>>
                                <%= From g In s.Data.OrderBy(Function(kv) kv.Key).GroupBy(Function(kv) kv.Key >> 16) Select
                                    <Row ss:Index=<%= g.Key %>>
                                        <%= From kv In g Select
                                            <Cell ss:Index=<%= kv.Key And &HFFFF %> ss:Formula=<%= kv.Value.Formula %>><%= DataXml(kv.Value.Value) %></Cell> %>
                                    </Row> %>
                            </Table>
                            <%= If(s.Visible = XlSheetVisibility.xlSheetVisible, Nothing,
                                <x:WorksheetOptions>
                                    <x:Visible><%= If(s.Visible = XlSheetVisibility.xlSheetHidden, "SheetHidden", "SheetVeryHidden") %></x:Visible>
                                </x:WorksheetOptions>) %>
                        </Worksheet> %>
                </Workbook>
            ' Elements are written unprefixed, as Excel writes them: the default namespace is declared last.
            doc.Root.Attribute("xmlns").Remove()
            doc.Root.Add(New XAttribute("xmlns", doc.Root.Name.NamespaceName))
            doc.Save(fileName)
            If copy Then Props.Values = kept Else mSaved = True
        End Sub

        Private Shared Function NamesXml(ByVal names As List(Of XElement)) As XElement
            Return If(names.Count = 0, Nothing, <Names><%= names %></Names>)
        End Function

        Private Shared Function Iso(ByVal d As Object) As String
            Return CDate(d).ToUniversalTime().ToString("yyyy-MM-dd\THH:mm:ss\Z", Inv)
        End Function

        Private Shared Function DataXml(ByVal v As Object) As XElement
            If v Is Nothing Then Return Nothing
            Dim type As String = "Number", text As String
            Select Case System.Type.GetTypeCode(v.GetType())
                Case TypeCode.Boolean : type = "Boolean" : text = If(CBool(v), "1", "0")
                Case TypeCode.DateTime : type = "DateTime" : text = CDate(v).ToString("yyyy-MM-dd\THH:mm:ss.fff", Inv)
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    text = Convert.ToDouble(v).ToString("R", Inv)
                Case Else
                    type = If(TypeOf v Is CellError, "Error", "String") : text = v.ToString()
            End Select
            Return <Data ss:Type=<%= type %>><%= text %></Data>
        End Function

        Private Sub Load(ByVal fileName As String)
            Dim root As XElement = XDocument.Load(fileName).Root
            For Each e As XElement In root.<o:DocumentProperties>.Elements()
                Select Case e.Name.LocalName
                    Case "Author" : Props.Values("Author") = e.Value
                    Case "LastAuthor" : Props.Values("Last Author") = e.Value
                    Case "Created" : Props.Values("Creation Date") = Date.Parse(e.Value, Inv, DateTimeStyles.RoundtripKind).ToLocalTime()
                    Case "LastSaved" : Props.Values("Last Save Time") = Date.Parse(e.Value, Inv, DateTimeStyles.RoundtripKind).ToLocalTime()
                End Select
            Next
            ' Names stay raw XML: unlike Excel, inserting or deleting cells does not rewrite the
            ' references they hold.
            Names.AddRange(root.<Names>.<NamedRange>)
            For Each ws As XElement In root.<Worksheet>
                Dim s As New Worksheet(Me, ws.@ss:Name)
                s.Names.AddRange(ws.<Names>.<NamedRange>)
                Dim r As Integer = 0
                For Each row As XElement In ws.<Table>.<Row>
                    r = If(row.@ss:Index Is Nothing, r + 1, CInt(row.@ss:Index))
                    Dim c As Integer = 0
                    For Each cell As XElement In row.<Cell>
                        c = If(cell.@ss:Index Is Nothing, c + 1, CInt(cell.@ss:Index))
                        Dim d As New CellData With {.Formula = cell.@ss:Formula, .Value = ParseData(cell.<Data>.FirstOrDefault())}
                        ' Cell styles are not read, and a cell with neither formula nor data is
                        ' not kept.
                        If d.Formula IsNot Nothing OrElse d.Value IsNot Nothing Then s.Data(Range.Key(r, c)) = d
                    Next
                Next
                Select Case ws.<x:WorksheetOptions>.<x:Visible>.Value
                    Case "SheetHidden" : s.Vis = XlSheetVisibility.xlSheetHidden
                    Case "SheetVeryHidden" : s.Vis = XlSheetVisibility.xlSheetVeryHidden
                End Select
                List.Add(s)
            Next
        End Sub

        Private Shared Function ParseData(ByVal d As XElement) As Object
            If d Is Nothing Then Return Nothing
            Select Case d.@ss:Type
                Case "Number" : Return Double.Parse(d.Value, Inv)
                Case "DateTime" : Return Date.Parse(d.Value, Inv)
                Case "Boolean" : Return d.Value.Trim() = "1"
                Case "Error" : Return New CellError(d.Value)
                Case Else : Return d.Value
            End Select
        End Function
    End Class

    Public Class Sheets
        Private ReadOnly Book As Workbook

        Friend Sub New(ByVal book As Workbook)
            Me.Book = book
        End Sub

        ''' <summary>A sheet by name (a missing name throws) or by 1-based number.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return Core.Find(Book.List, Index, Function(s) s.Name)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Book.List.Count
            End Get
        End Property

        ''' <summary>A new sheet "SheetN" after After (or before Before, or before the active sheet); it becomes active.</summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Object
            Dim n As Integer = 1
            Do While Book.List.Exists(Function(s) String.Equals(s.Name, "Sheet" & n, StringComparison.OrdinalIgnoreCase))
                n += 1
            Loop
            Dim ns As New Worksheet(Book, "Sheet" & n)
            ' Count and Type are ignored, so exactly one worksheet is added; in Excel, Count adds
            ' several and Type can add a chart or another kind of sheet.
            Book.List.Insert(If(After IsNot Nothing, Book.List.IndexOf(After) + 1, Book.List.IndexOf(If(Before, Book.Active))), ns)
            Book.Active = ns
            Book.Changed()
            Return ns
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Friend Data As New Dictionary(Of Long, CellData)
        Friend ReadOnly Names As New List(Of XElement)
        Friend Selection As Range
        Friend Vis As XlSheetVisibility = XlSheetVisibility.xlSheetVisible
        Private mName As String

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            Me.Book = book
            mName = name
        End Sub

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                ' No check of the new name: Excel rejects a name already used by another sheet,
                ' longer than 31 characters or holding characters such as / or ?.
                If mName <> value Then Book.Changed()
                mName = value
            End Set
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Book
            End Get
        End Property

        Public Property Visible As XlSheetVisibility
            Get
                Return Vis
            End Get
            Set(ByVal value As XlSheetVisibility)
                ' Excel refuses to hide the last visible sheet; here every sheet can be hidden,
                ' after which a reopened workbook falls back to its first sheet as active.
                If Vis <> value Then Book.Changed()
                Vis = value
            End Set
        End Property

        ''' <summary>All cells of the sheet; Cells(row, column) is one cell.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, New Area(1, 1, Excel.Range.MaxRow, Excel.Range.MaxCol))
            End Get
        End Property

        ''' <summary>The range of an A1 address: "B2", "B2:C4", "3:5", "C:D", "$A$1", areas joined by commas.</summary>
        Public ReadOnly Property Range(ByVal Cell1 As String) As Range
            Get
                Return New Range(Me, Cell1.Split(","c).Select(AddressOf Area.Parse).ToArray())
            End Get
        End Property

        ''' <summary>Makes this the workbook's active sheet.</summary>
        Public Sub [Select](Optional ByVal Replace As Object = Nothing)
            ' Replace is ignored; Excel uses it to add the sheet to a group selection.
            Book.Active = Me
        End Sub

        ''' <summary>Sets a cell: Nothing or "" empties it, text starting with "=" is a formula (R1C1).</summary>
        Friend Sub SetCell(ByVal row As Integer, ByVal col As Integer, ByVal v As Object)
            ' Unlike Excel, text is stored as given, so "12" stays a string rather than becoming a
            ' number, and a formula gets no computed value, so Value then reads Nothing.
            If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then
                Data.Remove(Excel.Range.Key(row, col))
            ElseIf TypeOf v Is String AndAlso CStr(v).StartsWith("=") Then
                Data(Excel.Range.Key(row, col)) = New CellData With {.Formula = CStr(v)}
            Else
                Data(Excel.Range.Key(row, col)) = New CellData With {.Value = v}
            End If
            Book.Changed()
        End Sub

        ''' <summary>Shifts the cells for an insert or delete of area a, down/up (down True) or right/left.</summary>
        Friend Sub Shift(ByVal a As Area, ByVal down As Boolean, ByVal insert As Boolean)
            ' Only cell contents move: formulas and names are not rewritten as Excel rewrites
            ' references on insert and delete, and cells pushed beyond the last row or column are
            ' kept where Excel would refuse the insert.
            Dim lo As Integer = If(down, a.R1, a.C1), hi As Integer = If(down, a.R2, a.C2)
            Dim n As Integer = hi - lo + 1
            Dim moved As New Dictionary(Of Long, CellData)
            For Each kv As KeyValuePair(Of Long, CellData) In Data
                Dim r As Integer = CInt(kv.Key >> 16), c As Integer = CInt(kv.Key And &HFFFF)
                Dim along As Integer = If(down, r, c), across As Integer = If(down, c, r)
                If across >= If(down, a.C1, a.R1) AndAlso across <= If(down, a.C2, a.R2) AndAlso along >= lo Then
                    If insert Then
                        along += n
                    ElseIf along <= hi Then
                        Continue For
                    Else
                        along -= n
                    End If
                End If
                moved(If(down, Excel.Range.Key(along, c), Excel.Range.Key(r, along))) = kv.Value
            Next
            Data = moved
            Book.Changed()
        End Sub
    End Class

    Friend Structure Area
        Public R1, C1, R2, C2 As Integer

        Public Sub New(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
        End Sub

        Public Shared Function Parse(ByVal a1 As String) As Area
            Dim p() As String = a1.Trim().Replace("$", "").Split(":"c)
            Dim a = Corner(p(0)), b = Corner(p(p.Length - 1))
            Return New Area(If(a.r = 0, 1, a.r), If(a.c = 0, 1, a.c), If(b.r = 0, Range.MaxRow, b.r), If(b.c = 0, Range.MaxCol, b.c))
        End Function

        Private Shared Function Corner(ByVal s As String) As (r As Integer, c As Integer)
            Dim c As Integer = 0, i As Integer = 0
            Do While i < s.Length AndAlso Char.IsLetter(s(i))
                c = c * 26 + AscW(Char.ToUpperInvariant(s(i))) - 64
                i += 1
            Loop
            Return (If(i < s.Length, CInt(s.Substring(i)), 0), c)
        End Function

        Public Overrides Function ToString() As String
            If C1 = 1 AndAlso C2 = Range.MaxCol Then Return "$" & R1 & ":$" & R2
            If R1 = 1 AndAlso R2 = Range.MaxRow Then Return "$" & ColName(C1) & ":$" & ColName(C2)
            Dim s As String = "$" & ColName(C1) & "$" & R1
            If R1 <> R2 OrElse C1 <> C2 Then s &= ":$" & ColName(C2) & "$" & R2
            Return s
        End Function

        Private Shared Function ColName(ByVal c As Integer) As String
            Dim s As String = ""
            Do While c > 0
                c -= 1
                s = ChrW(65 + c Mod 26) & s
                c \= 26
            Loop
            Return s
        End Function
    End Structure

    Public Class Range
        Friend Const MaxRow As Integer = 1048576, MaxCol As Integer = 16384
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Areas() As Area

        Friend Sub New(ByVal sheet As Worksheet, ByVal ParamArray areas() As Area)
            Me.Sheet = sheet
            Me.Areas = areas
        End Sub

        Friend Shared Function Key(ByVal row As Integer, ByVal col As Integer) As Long
            Return (CLng(row) << 16) Or col
        End Function

        ''' <summary>The cell at (RowIndex, ColumnIndex), counted from this range's top left cell as 1.</summary>
        Default Public ReadOnly Property Item(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Get
                Return Offset(RowIndex - 1, ColumnIndex - 1).Cell()
            End Get
        End Property

        Private Function Cell() As Range
            Return New Range(Sheet, New Area(Row, Column, Row, Column))
        End Function

        ''' <summary>The top left cell's value (Nothing when empty); a formula cell keeps the value it was loaded with.</summary>
        Public Property Value As Object
            Get
                Dim d As CellData = Nothing
                ' Only the top-left cell is read or written; Excel's Value on a range of several
                ' cells reads a two-dimensional array and writes every cell.
                Return If(Sheet.Data.TryGetValue(Key(Row, Column), d), d.Value, Nothing)
            End Get
            Set(ByVal v As Object)
                Sheet.SetCell(Row, Column, v)
            End Set
        End Property

        Public Function Offset(ByVal RowOffset As Integer, ByVal ColumnOffset As Integer) As Range
            Return New Range(Sheet, Areas.Select(Function(a) New Area(a.R1 + RowOffset, a.C1 + ColumnOffset, a.R2 + RowOffset, a.C2 + ColumnOffset)).ToArray())
        End Function

        Public ReadOnly Property Row As Integer
            Get
                Return Areas(0).R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return Areas(0).C1
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        ''' <summary>Only marks the workbook changed: column widths are not kept.</summary>
        Public WriteOnly Property ColumnWidth As Object
            Set(ByVal value As Object)
                Sheet.Book.Changed()
            End Set
        End Property

        ''' <summary>Absolute A1 address: $A$1, $A$1:$B$2, $C:$D, $3:$5, areas joined by ",".</summary>
        Public ReadOnly Property Address As String
            Get
                Return String.Join(",", Areas)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, Areas.Select(Function(a) New Area(a.R1, 1, a.R2, MaxCol)).ToArray())
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, Areas.Select(Function(a) New Area(1, a.C1, MaxRow, a.C2)).ToArray())
            End Get
        End Property

        ''' <summary>Inserts blank cells in place of the range, shifting the others down or right (whole columns: right).</summary>
        Public Function Insert(Optional ByVal Shift As Object = Nothing, Optional ByVal CopyOrigin As Object = Nothing) As Object
            ' With Shift omitted Excel chooses the direction from the range's shape; here cells
            ' move down unless the first area spans whole columns (not the whole sheet), which
            ' move right.
            Dim down As Boolean = If(Shift Is Nothing, Not IsWholeColumn(), CInt(Shift) = XlInsertShiftDirection.xlShiftDown)
            Return ShiftAreas(down, True)
        End Function

        ''' <summary>Deletes the range's cells, shifting the others up or left (whole columns: left).</summary>
        Public Function Delete(Optional ByVal Shift As Object = Nothing) As Object
            Dim down As Boolean = If(Shift Is Nothing, Not IsWholeColumn(), CInt(Shift) = XlDeleteShiftDirection.xlShiftUp)
            Return ShiftAreas(down, False)
        End Function

        Private Function IsWholeColumn() As Boolean
            Return Areas(0).R1 = 1 AndAlso Areas(0).R2 = MaxRow AndAlso Areas(0).C2 < MaxCol
        End Function

        Private Function ShiftAreas(ByVal down As Boolean, ByVal insert As Boolean) As Boolean
            For Each a As Area In Areas.OrderByDescending(Function(x) If(down, x.R1, x.C1))
                Sheet.Shift(a, down, insert)
            Next
            Return True
        End Function

        ''' <summary>Activates the range's sheet and makes the range the selection.</summary>
        Public Sub [Select]()
            Sheet.Book.Active = Sheet
            ' Excel's Range.Select fails when the range's sheet is not the active one; here it
            ' activates that sheet first.
            Sheet.Selection = Me
        End Sub
    End Class

End Namespace
