' A grid that mirrors one XLImport worksheet. Row 0 and column 0 hold headers, and each sheet cell
' sits at its own 1-based row and column. Assigning Sheet rebuilds the grid: headers are built
' first and fix the row heights and column widths, then one SSACell per position is placed using
' those sizes. Drawing marks the title when the sheet is referenced or was inserted. The overload
' that takes a change log then outlines inserted ranges in green and draws black lines for deleted
' ones, for log entries that name this sheet. Audit helpers mark cells whose formulas match a
' chosen cell and clear those marks.
Imports XLImport
Public Class SSASheet
    Inherits GrayBoxGrid.GBGrid2

#Region "Initialization"
    ''' <summary>
    ''' Nothing until Sheet is set; Translator then returns Nothing, while toBitMap and
    ''' ClearAllAuditSettings need a sheet.
    ''' </summary>
    Private lclXLSheet As XLSheet = Nothing
    Private lclSheetNo As Integer = -1
    Private lclisRef As Boolean = False

#End Region
#Region "Properties"
    Public Property Sheet() As XLSheet
        Get
            Return lclXLSheet
        End Get
        Set(ByVal Value As XLSheet)
            lclXLSheet = Value
            InitializeSheet()
        End Set
    End Property
    Public ReadOnly Property Translator() As FormulaTranslator
        Get
            If lclXLSheet IsNot Nothing Then
                Return lclXLSheet.Translator
            End If
            Return Nothing
        End Get
    End Property

    Public Property SheetNumber() As Integer
        Get
            Return lclSheetNo
        End Get
        Set(ByVal Value As Integer)
            lclSheetNo = Value
        End Set
    End Property
    Public Property isReferenced() As Boolean
        Get
            Return lclisRef
        End Get
        Set(ByVal value As Boolean)
            lclisRef = value
        End Set
    End Property

#End Region
#Region "Organization"
    ''' <summary>
    ''' A Nothing sheet leaves the grid as it was. A sheet with no rows or no columns gives a 1 by 1
    ''' grid holding only the blank corner header.
    ''' </summary>
    Private Sub InitializeSheet()
        If lclXLSheet IsNot Nothing Then
            If lclXLSheet.Rows > 0 And lclXLSheet.Columns > 0 Then
                With lclXLSheet
                    ' One extra row and column hold the headers; for example, a 10 by 3 sheet
                    ' gives 11 rows and 4 columns.
                    Rows = .Rows + 1
                    Columns = .Columns + 1
                    HeaderColumns = 1
                    HeaderRows = 1
                    DfltCellStyle = New SSACellStyle
                    Dim LeftSpot As Integer
                    Dim TopSpot As Integer
                    Dim R As Integer
                    Dim C As Integer
                    Dim tmpCell As SSACell

                    ' Must run before the loop, because it sets the RowHeight and ColumnWidth
                    ' values that size and place each data cell.
                    InitializeHeaders()

                    LeftSpot = 0
                    TopSpot = 0
                    ' Fills column by column. TopSpot adds up row heights down a column and resets
                    ' for the next column, while LeftSpot adds up column widths. Positions count
                    ' from 0 with no header offset, so cell (1,1) sits at (0,0).
                    For C = 1 To .Columns
                        For R = 1 To .Rows
                            ' Every position gets an SSACell, even where the sheet has no cell.
                            ' Such cells keep no XLCell and default Row and Column.
                            tmpCell = New SSACell
                            If lclXLSheet.Cell(R, C) IsNot Nothing Then
                                tmpCell.Row = R
                                tmpCell.Column = C
                                tmpCell.XLCell = lclXLSheet.Cell(R, C)
                            End If
                            ' Styled after XLCell is assigned, because CreateCellStyle reads the
                            ' value that it supplies.
                            tmpCell.Style = CreateCellStyle(tmpCell)
                            tmpCell.Left = LeftSpot
                            tmpCell.Top = TopSpot
                            tmpCell.Width = ColumnWidth(C)
                            tmpCell.Height = RowHeight(R)
                            tmpCell.Parent = Me
                            Cell(R, C) = tmpCell
                            TopSpot += RowHeight(R)
                        Next
                        TopSpot = 0
                        LeftSpot += ColumnWidth(C)
                    Next
                End With
            Else
                Rows = 1
                Columns = 1
                HeaderColumns = 1
                HeaderRows = 1
                DfltCellStyle = New SSACellStyle
                InitializeHeaders()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Right-aligns values that IsNumeric accepts, for example "12.5". Other values, for example
    ''' "abc", keep the default alignment.
    ''' </summary>
    Private Function CreateCellStyle(ByVal C As SSACell) As GrayBoxGrid.iStyle
        Dim V As String
        V = C.CellValue
        Dim S As New SSACellStyle
        If IsNumeric(V) Then
            S.StringFormat.Alignment = StringAlignment.Far
        End If
        Return S
    End Function
    ''' <summary>
    ''' Builds a row header for every row, including row 0, showing its index and setting RowHeight
    ''' from the header cell. It also builds lettered headers for columns 1 onward, setting
    ''' ColumnWidth from each header cell. Sheet must not be Nothing, since the title reads its
    ''' name.
    ''' </summary>
    Private Sub InitializeHeaders()
        Dim CS As GrayBoxGrid.SimpleStyle = New GrayBoxGrid.SimpleStyle
        With CS
            .FontSize = 10
            .Bold = True
            .StringFormat.Alignment = StringAlignment.Center
        End With
        TitleText = lclXLSheet.SheetName

        Dim RS As New GrayBoxGrid.SimpleStyle
        With RS
            .BackColor = Brushes.LightGray
            .BorderWidth = 0
            .Italics = True
            .NumberFormat = "####0"
            .StringFormat.Alignment = StringAlignment.Far
            .StringFormat.LineAlignment = StringAlignment.Center
        End With

        Dim R As Integer
        Dim RC As GrayBoxGrid.SimpleCell
        ' The row-header column has a fixed width of 40, whatever the header cells measure.
        ColumnWidth(0) = 40
        For R = 0 To Rows - 1
            RC = New GrayBoxGrid.SimpleCell
            RC.CellValue = CStr(R)
            RC.Style = RS
            RowHeight(R) = RC.Height
            RC.Parent = Me
            Cell(R, 0) = RC
        Next

        Dim ColS As New GrayBoxGrid.SimpleStyle
        With ColS
            .BackColor = Brushes.LightGray
            .BorderWidth = 0
            .Italics = True
            .NumberFormat = "####0"
            .StringFormat.Alignment = StringAlignment.Center
            .StringFormat.LineAlignment = StringAlignment.Far
        End With

        Dim C As Integer
        Dim CC As GrayBoxGrid.SimpleCell
        For C = 1 To Columns - 1
            CC = New GrayBoxGrid.SimpleCell
            CC.CellValue = CvtNumtoCol(C)
            CC.Style = ColS
            ColumnWidth(C) = CC.Width
            CC.Parent = Me
            Cell(0, C) = CC
        Next
        ' The corner cell was given "0" by the row loop, so it is blanked here.
        Cell(0, 0).CellValue = ""
    End Sub
    ''' <summary>
    ''' Letters are built from code 64 plus the number. For example, 1 gives "A" and 26 gives "Z".
    ''' For 27, N1 is Int(26/26) = 1, giving "A", and 27 − 26 leaves 1, so "AA". For 53, N1 is 2,
    ''' giving "B", and 1 remains, so "BA".
    ''' </summary>
    Private Function CvtNumtoCol(ByVal ColNum As Integer) As String
        Dim Results As String
        Dim N1 As Integer
        Results = ""

        If ColNum > 26 Then
            N1 = Int((ColNum - 1) / 26)
            Results = Chr(N1 + 64)
            ColNum = ColNum - (N1 * 26)
        End If
        Results = Results & Chr(ColNum + 64)
        Return Results
    End Function
    ''' <summary>
    ''' Takes the smaller of the two fit ratios, so both dimensions fit. The result is clamped to
    ''' the range 0.1 to 1. For example, width 400 over 800 gives 0.5 and height 300 over 1000 gives
    ''' 0.3, so Zoom is 0.3. Sheet must not be Nothing.
    ''' </summary>
    Public Sub ZoomtoFit()
        If Rows > 0 And Columns > 0 Then
            ' The fit considers only the populated extent reported by the sheet, not the full
            ' grid.
            Dim maxrows As Integer = Sheet.LastPopulatedRow()
            Dim maxcols As Integer = Sheet.LastPopulatedColumn()
            Dim CellRateWidth As Single
            Dim CellRateHeight As Single
            ' TotalWidth(maxcols − 1) sums grid columns 0 through maxcols − 1, which includes the
            ' row-header column.
            CellRateWidth = CSng(Width / TotalWidth(maxcols - 1))
            CellRateHeight = CSng(Height / TotalHeight(maxrows - 1))
            If CellRateWidth < CellRateHeight Then
                Zoom = CellRateWidth
            Else
                Zoom = CellRateHeight
            End If
            If Zoom > 1 Then
                Zoom = 1
            End If
            If Zoom < 0.1 Then
                Zoom = 0.1
            End If
        Else
            Zoom = 1
        End If
    End Sub
    ''' <summary>
    ''' Scans from index 0, so the header column counts too. GetSmallestRow below does the same for
    ''' rows.
    ''' </summary>
    Private Function GetSmallestColumn() As Integer
        Dim I As Integer
        Dim R As Integer
        R = ColumnWidth(0)
        For I = 1 To Columns - 1
            If ColumnWidth(I) < R Then
                R = ColumnWidth(I)
            End If
        Next
        Return R
    End Function
    Private Function GetSmallestRow() As Integer
        Dim I As Integer
        Dim R As Integer
        R = RowHeight(0)
        For I = 1 To Rows - 1
            If RowHeight(I) < R Then
                R = RowHeight(I)
            End If
        Next
        Return R
    End Function
    ''' <summary>
    ''' The sum includes LastCol itself; for example, LastCol 2 adds columns 0, 1 and 2. A negative
    ''' value gives 0. TotalHeight works the same way for rows.
    ''' </summary>
    Private Function TotalWidth(ByVal LastCol As Integer) As Integer
        Dim Total As Integer = 0
        Dim C As Integer
        For C = 0 To LastCol
            Total += ColumnWidth(C)
        Next
        Return Total
    End Function
    Private Function TotalHeight(ByVal LastRow As Integer) As Integer
        Dim Total As Integer = 0
        Dim C As Integer
        For C = 0 To LastRow
            Total += RowHeight(C)
        Next
        Return Total
    End Function
#End Region
#Region "Rendering"

    ''' <summary>
    ''' TitleStyle is changed in place before the base draw. A referenced sheet gets a
    ''' blanched-almond title, and an inserted sheet a 2-wide lime border. Otherwise the border
    ''' width is 0 and the color is left unchanged.
    ''' </summary>
    Default Overrides ReadOnly Property toBitMap(ByVal SrcG As Drawing.Graphics) As System.Drawing.Bitmap
        Get
            If isReferenced Then
                TitleStyle.BackColor = Brushes.BlanchedAlmond
            Else
                TitleStyle.BackColor = Brushes.White
            End If
            If lclXLSheet.wasInserted Then
                TitleStyle.BorderColor = Color.LimeGreen
                TitleStyle.BorderWidth = 2
            Else
                TitleStyle.BorderWidth = 0
            End If
            Return MyBase.toBitMap(SrcG)
        End Get
    End Property
    ''' <summary>
    ''' The bitmap above (title marks of a referenced or inserted sheet) with the change-log
    ''' markers painted over it.
    ''' </summary>
    Default Public Overloads ReadOnly Property toBitMap(ByVal SrcG As Drawing.Graphics, ByVal LF As XLChangeLog) As System.Drawing.Bitmap
        Get
            Dim Results As Bitmap
            Dim G As Graphics

            ' Calls the one-argument overload, so the title marks are applied before the
            ' change-log markers.
            Results = toBitMap(SrcG)
            G = Graphics.FromImage(Results)

            DrawInsertedDeleted(LF, G)
            G.Dispose()
            Return Results
        End Get
    End Property
#End Region

#Region "Events"

    ''' <summary>
    ''' Visits every grid position, visible or not, and clears isSimilar on each SSACell that has an
    ''' XLCell. Header cells are skipped by the type test.
    ''' </summary>
    Public Sub ClearClickAuditSettings()
        Dim C As Integer
        Dim R As Integer
        For C = 0 To Columns - 1
            For R = 0 To Rows - 1
                If Cell(R, C) IsNot Nothing Then
                    If TypeOf (Cell(R, C)) Is SSACell Then
                        If CType(Cell(R, C), SSACell).XLCell IsNot Nothing Then
                            CType(Cell(R, C), SSACell).isSimilar = False
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Passes the reset to the worksheet object; isSimilar flags on this grid's cells are not
    ''' touched here.
    ''' </summary>
    Public Sub ClearAllAuditSettings()
        lclXLSheet.ClearAllAuditSettings()
    End Sub
    ''' <summary>
    ''' Asks the cell's worksheet for matching formulas and marks each matching SSACell as similar.
    ''' Only visible cells are redrawn on G now; the rest show the mark when next drawn. Earlier
    ''' marks stay set until ClearClickAuditSettings clears them.
    ''' </summary>
    Public Sub SetSimilar(ByVal C As SSACell, ByVal G As Graphics)
        If C IsNot Nothing Then
            If C.XLCell IsNot Nothing Then
                Dim CL As ArrayList = C.XLCell.ParentSheet.MatchingFormulas(C.XLCell)
                Dim I As Integer
                Dim tmpXLCell As XLCell
                Dim tmpSSACell As SSACell
                For I = 0 To CL.Count - 1
                    ' List items that are not XLCell are skipped.
                    If TypeOf (CL.Item(I)) Is XLCell Then
                        tmpXLCell = CType(CL.Item(I), XLCell)
                        tmpSSACell = FindCell(tmpXLCell)
                        tmpSSACell.isSimilar = True
                        If isVisibleCell(tmpSSACell.Row, tmpSSACell.Column) Then
                            tmpSSACell.Draw(G)
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each log entry is turned into an object through this sheet's Translator. Only cell
    ''' references whose Sheet equals this sheet's name are drawn; other entry types are ignored.
    ''' </summary>
    Public Sub DrawInsertedDeleted(ByVal LF As XLChangeLog, ByVal G As Graphics)
        Dim thislogEntry As XLChangeLogItem
        Dim CO As Object
        Dim CR As XLCellRef

        For Each thislogEntry In LF.Items
            CO = thislogEntry.toObject(Translator)
            If TypeOf (CO) Is XLCellRef Then
                CR = CType(CO, XLCellRef)
                ' Deleted columns pass True and deleted ranges pass False; both insert kinds share
                ' the green outline.
                If CR.Sheet = lclXLSheet.SheetName Then
                    Select Case thislogEntry.LogEntry
                        Case XLChangeLogItem.LogEntryType.dDeleteColumns
                            DrawDeleted(CR, G, True)
                        Case XLChangeLogItem.LogEntryType.dDeleteRange
                            DrawDeleted(CR, G, False)
                        Case XLChangeLogItem.LogEntryType.nInsertRange
                            DrawInserted(CR, G)
                        Case XLChangeLogItem.LogEntryType.nInsertColumns
                            DrawInserted(CR, G)
                    End Select
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' A whole-column reference is tested before a whole-row one. Partial ranges are outlined from
    ''' their start to end cell, and a single cell uses its start for both corners.
    ''' </summary>
    Private Sub DrawInserted(ByVal CR As XLCellRef, ByVal G As Graphics)
        Dim P As Pen
        P = New Pen(Brushes.LimeGreen)
        P.Width = 2
        If CR.isWholeColumn Then
            DrawRectangle_WholeColumn(CR.StartAddress.Column, GetEndCol(CR), P, G)
        ElseIf CR.isWholeRow Then
            DrawRectangle_WholeRow(CR.StartAddress.Row, GetEndRow(CR), P, G)
        Else
            Dim R As Rectangle
            R = toRectangle(CR.StartAddress.Row, CR.StartAddress.Column, GetEndRow(CR), GetEndCol(CR), True)
            G.DrawRectangle(P, R)
        End If
        P.Dispose()
    End Sub
    ''' <summary>
    ''' Unlike DrawInserted, whole rows are tested before whole columns. Whole rows and columns get
    ''' a line at the start row or column only; partial ranges cover start to end.
    ''' </summary>
    Private Sub DrawDeleted(ByVal CR As XLCellRef, ByVal G As Graphics, ByVal isLeftShift As Boolean)
        Dim P As Pen
        P = New Pen(Brushes.Black)
        P.Width = 2
        If CR.isWholeRow Then
            Alt_DrawLine_WholeRow(CR.StartAddress.Row, P, G)
        ElseIf CR.isWholeColumn Then
            Alt_DrawLine_WholeColumn(CR.StartAddress.Column, P, G)
        Else
            DrawLine_Range(CR.StartAddress.Row, CR.StartAddress.Column, GetEndRow(CR), GetEndCol(CR), P, G)
        End If
        P.Dispose()
    End Sub
    ''' <summary>
    ''' A reference without an end address ends where it starts; for example, a lone cell in column
    ''' 2 returns 2. GetEndRow does the same for rows.
    ''' </summary>
    Private Function GetEndCol(ByVal CR As XLCellRef) As Integer
        If CR.EndAddress Is Nothing Then
            Return CR.StartAddress.Column
        Else
            Return CR.EndAddress.Column
        End If
    End Function
    Private Function GetEndRow(ByVal CR As XLCellRef) As Integer
        If CR.EndAddress Is Nothing Then
            Return CR.StartAddress.Row
        Else
            Return CR.EndAddress.Row
        End If
    End Function

#End Region
#Region "Drilling Down"
    ''' <summary>
    ''' The cell's sheet address is used directly as the grid position, which matches how
    ''' InitializeSheet places data cells. That position must hold an SSACell, and a Nothing input
    ''' gives Nothing.
    ''' </summary>
    Public Function FindCell(ByVal C As XLCell) As SSACell
        If C IsNot Nothing Then
            Return CType(Cell(C.Address.Row, C.Address.Column), SSACell)
        End If
        Return Nothing
    End Function
#End Region
End Class
