Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A grid drawn into a bitmap that its parent control paints at Left/Top. From the top: the title
''' (when TitleText is set), the header rows, the data rows; from the left: the header columns, the
''' data columns. Headers stay in place while the data scrolls by whole rows and columns.
''' Left/Top/Right/Bottom, GetCellAt, GetRectangleForCell(…, False) and iCell.toRectangle are in the
''' parent control's pixels; toRectangle(…, True) and the Draw* helpers in the grid's bitmap pixels.
''' Column widths and row heights are unzoomed; the bitmap shows them at Zoom.
''' </summary>
Public Class GBGrid2
    Friend Const DefaultColumnWidth As Integer = 64
    Friend Const DefaultRowHeight As Integer = 16

    Private lclRows As Integer = 0
    Private lclColumns As Integer = 0
    Private lclCells(-1, -1) As iCell
    Private lclColW(-1) As Integer
    Private lclRowH(-1) As Integer
    Private lclScrollRow As Integer = 0
    Private lclScrollCol As Integer = 0
    Private lclSelected As New List(Of iCell)

#Region "Properties"
    Public Property Left() As Integer
    Public Property Top() As Integer
    Public Property Width() As Integer = 100
    Public Property Height() As Integer = 100
    Public ReadOnly Property Right() As Integer
        Get
            Return Left + Width
        End Get
    End Property
    Public ReadOnly Property Bottom() As Integer
        Get
            Return Top + Height
        End Get
    End Property
    Public Property HeaderRows() As Integer
    Public Property HeaderColumns() As Integer
    Public Overridable Property Zoom() As Single = 1
    Public Property TitleText() As String = ""
    Public Property TitleStyle() As iStyle = New SimpleStyle
    ''' <summary>Fonts and text format of cells added without a style of their own.</summary>
    Public Property DfltCellStyle() As iStyle = New SimpleStyle
    ''' <summary>Outline of the whole grid; width 0 draws none.</summary>
    Public Property BorderColor() As Color = Color.Gray
    Public Property BorderWidth() As Integer = 0

    ''' <summary>Header rows included. Changing it keeps the cells that still fit and scrolls to the top.</summary>
    Public Property Rows() As Integer
        Get
            Return lclRows
        End Get
        Set(ByVal Value As Integer)
            Resize(Value, lclColumns)
        End Set
    End Property
    Public Property Columns() As Integer
        Get
            Return lclColumns
        End Get
        Set(ByVal Value As Integer)
            Resize(lclRows, Value)
        End Set
    End Property
    Private Sub Resize(ByVal R As Integer, ByVal C As Integer)
        Dim NewCells(R - 1, C - 1) As iCell
        For i As Integer = 0 To Math.Min(R, lclRows) - 1
            For j As Integer = 0 To Math.Min(C, lclColumns) - 1
                NewCells(i, j) = lclCells(i, j)
            Next
        Next
        lclCells = NewCells
        ReDim Preserve lclRowH(R - 1)
        ReDim Preserve lclColW(C - 1)
        For i As Integer = lclRows To R - 1
            lclRowH(i) = DefaultRowHeight
        Next
        For j As Integer = lclColumns To C - 1
            lclColW(j) = DefaultColumnWidth
        Next
        lclRows = R
        lclColumns = C
        lclScrollRow = 0
        lclScrollCol = 0
    End Sub

    Public Property ColumnWidth(ByVal Index As Integer) As Integer
        Get
            Return lclColW(Index)
        End Get
        Set(ByVal Value As Integer)
            lclColW(Index) = Value
        End Set
    End Property
    Public Property RowHeight(ByVal Index As Integer) As Integer
        Get
            Return lclRowH(Index)
        End Get
        Set(ByVal Value As Integer)
            lclRowH(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing outside the grid. Storing a cell makes this grid its Parent, places it in this slot
    ''' and, if it has no style of its own, gives it DfltCellStyle's fonts.
    ''' </summary>
    Public Property Cell(ByVal Row As Integer, ByVal Column As Integer) As iCell
        Get
            If Row < 0 Or Column < 0 Or Row >= lclRows Or Column >= lclColumns Then Return Nothing
            Return lclCells(Row, Column)
        End Get
        Set(ByVal Value As iCell)
            lclCells(Row, Column) = Value
            If Value Is Nothing Then Exit Property
            Value.Parent = Me
            If TypeOf Value Is SimpleCell Then
                With CType(Value, SimpleCell)
                    .GridRow = Row
                    .GridColumn = Column
                    .AdoptStyle(DfltCellStyle)
                End With
            End If
        End Set
    End Property

    ''' <summary>First data row and column in view.</summary>
    Private ReadOnly Property FirstRow() As Integer
        Get
            Return HeaderRows + lclScrollRow
        End Get
    End Property
    Private ReadOnly Property FirstCol() As Integer
        Get
            Return HeaderColumns + lclScrollCol
        End Get
    End Property
#End Region

#Region "Geometry"
    Private Function TitleHeight() As Integer
        If TitleText = "" Then Return 0
        Using F As Font = SimpleStyle.MakeFont(TitleStyle, 1)
            Return CInt(Math.Ceiling(F.GetHeight(SimpleCell.MeasureG))) + 4
        End Using
    End Function

    ''' <summary>
    ''' Bitmap position of the leading edge of each index (one more than there are sizes): headers
    ''' from Origin, data from the end of the headers less the scrolled-away part.
    ''' </summary>
    Private Function Edges(ByVal S() As Integer, ByVal H As Integer, ByVal First As Integer, ByVal Origin As Integer) As Integer()
        Dim N As Integer = S.Length
        Dim Acc(N) As Integer
        For i As Integer = 0 To N - 1
            Acc(i + 1) = Acc(i) + S(i)
        Next
        H = Math.Min(H, N)
        First = Math.Min(First, N)
        Dim E(N) As Integer
        For i As Integer = 0 To N
            If i < H Then
                E(i) = Origin + CInt(Zoom * Acc(i))
            Else
                E(i) = Origin + CInt(Zoom * (Acc(H) + Acc(i) - Acc(First)))
            End If
        Next
        Return E
    End Function
    Private Function ColEdges() As Integer()
        Return Edges(lclColW, HeaderColumns, FirstCol, 0)
    End Function
    Private Function RowEdges() As Integer()
        Return Edges(lclRowH, HeaderRows, FirstRow, TitleHeight())
    End Function

    ''' <summary>The part of the bitmap a cell at Row, Column is drawn in: a header band or the data pane.</summary>
    Private Function Pane(ByVal Row As Integer, ByVal Column As Integer, ByVal RE() As Integer, ByVal CE() As Integer) As Rectangle
        Dim PX As Integer = CE(Math.Min(FirstCol, lclColumns))
        Dim PY As Integer = RE(Math.Min(FirstRow, lclRows))
        Dim X1 As Integer = If(Column < HeaderColumns, 0, PX)
        Dim X2 As Integer = If(Column < HeaderColumns, PX, Width)
        Dim Y1 As Integer = If(Row < HeaderRows, RE(0), PY)
        Dim Y2 As Integer = If(Row < HeaderRows, PY, Height)
        Return Rectangle.FromLTRB(X1, Y1, X2, Y2)
    End Function
    Friend Function PaneRectangle(ByVal Row As Integer, ByVal Column As Integer, ByVal Local As Boolean) As Rectangle
        Dim R As Rectangle = Pane(Row, Column, RowEdges(), ColEdges())
        If Not Local Then R.Offset(Left, Top)
        Return R
    End Function

    ''' <summary>The grid in the parent control's pixels.</summary>
    Public Function toRectangle() As Rectangle
        Return New Rectangle(Left, Top, Width, Height)
    End Function
    ''' <summary>
    ''' Cells R1,C1 to R2,C2 (inclusive) at the current zoom and scroll position: bitmap pixels when
    ''' Local, else the parent control's. Scrolled-away cells lie outside the grid.
    ''' </summary>
    Public Function toRectangle(ByVal R1 As Integer, ByVal C1 As Integer, ByVal R2 As Integer, ByVal C2 As Integer, ByVal Local As Boolean) As Rectangle
        Dim RE() As Integer = RowEdges()
        Dim CE() As Integer = ColEdges()
        Dim R As Rectangle = Rectangle.FromLTRB(CE(Clamp(C1, 0, lclColumns)), RE(Clamp(R1, 0, lclRows)), EndOf(CE, Clamp(C2, -1, lclColumns - 1), HeaderColumns, FirstCol), EndOf(RE, Clamp(R2, -1, lclRows - 1), HeaderRows, FirstRow))
        If Not Local Then R.Offset(Left, Top)
        Return R
    End Function
    Public Function GetRectangleForCell(ByVal Row As Integer, ByVal Column As Integer, ByVal Local As Boolean) As Rectangle
        Return toRectangle(Row, Column, Row, Column, Local)
    End Function

    ''' <summary>True when the cell is in the grid and starts inside its shown part (headers always).</summary>
    Public Function isVisibleCell(ByVal Row As Integer, ByVal Column As Integer) As Boolean
        If Row < 0 Or Column < 0 Or Row >= lclRows Or Column >= lclColumns Then Return False
        If Row >= HeaderRows AndAlso (Row < FirstRow OrElse RowEdges()(Row) >= Height) Then Return False
        If Column >= HeaderColumns AndAlso (Column < FirstCol OrElse ColEdges()(Column) >= Width) Then Return False
        Return True
    End Function

    ''' <summary>The data cell at a point of the parent control; Nothing on the title, headers and outside.</summary>
    Public Function GetCellAt(ByVal P As Point) As iCell
        Dim X As Integer = P.X - Left
        Dim Y As Integer = P.Y - Top
        If X >= Width Or Y >= Height Then Return Nothing
        Dim R As Integer = Find(RowEdges(), FirstRow, Y)
        Dim C As Integer = Find(ColEdges(), FirstCol, X)
        If R < 0 Or C < 0 Then Return Nothing
        Return lclCells(R, C)
    End Function
    Private Shared Function Find(ByVal E() As Integer, ByVal First As Integer, ByVal V As Integer) As Integer
        For i As Integer = First To E.Length - 2
            If E(i) <= V And V < E(i + 1) Then Return i
        Next
        Return -1
    End Function
    ''' <summary>The far edge of an index: the last header ends where the data pane starts.</summary>
    Private Shared Function EndOf(ByVal E() As Integer, ByVal Index As Integer, ByVal H As Integer, ByVal First As Integer) As Integer
        If Index = H - 1 Then Return E(Math.Min(First, E.Length - 1))
        Return E(Index + 1)
    End Function
    Private Shared Function Clamp(ByVal V As Integer, ByVal Lo As Integer, ByVal Hi As Integer) As Integer
        Return Math.Max(Lo, Math.Min(V, Hi))
    End Function
#End Region

#Region "Scrolling and keys"
    ''' <summary>Moves the view by whole data rows and columns (positive: down, right); stops at the ends.</summary>
    Public Sub ScrollBy(ByVal dRows As Integer, ByVal dColumns As Integer)
        lclScrollRow = Clamp(lclScrollRow + dRows, 0, Math.Max(0, lclRows - HeaderRows - 1))
        lclScrollCol = Clamp(lclScrollCol + dColumns, 0, Math.Max(0, lclColumns - HeaderColumns - 1))
    End Sub
    ''' <summary>Where the row (column) is out of view, makes it the first one shown; a header index leaves that axis.</summary>
    Public Sub ScrollTo(ByVal Row As Integer, ByVal Column As Integer)
        If Row >= HeaderRows AndAlso Not isVisibleCell(Row, 0) Then ScrollBy(Row - FirstRow, 0)
        If Column >= HeaderColumns AndAlso Not isVisibleCell(0, Column) Then ScrollBy(0, Column - FirstCol)
    End Sub
    ''' <summary>
    ''' Arrows scroll one row or column, PageUp/PageDown by the rows wholly in view (at least one).
    ''' Returns whether the key was one of these.
    ''' </summary>
    Public Function HandleKeyDown(ByVal Key As Keys, ByVal Ctrl As Boolean, ByVal Alt As Boolean, ByVal Shift As Boolean) As Boolean
        Select Case Key
            Case Keys.Up : ScrollBy(-1, 0)
            Case Keys.Down : ScrollBy(1, 0)
            Case Keys.Left : ScrollBy(0, -1)
            Case Keys.Right : ScrollBy(0, 1)
            Case Keys.PageUp : ScrollBy(-PageRows(), 0)
            Case Keys.PageDown : ScrollBy(PageRows(), 0)
            Case Else : Return False
        End Select
        Return True
    End Function
    Private Function PageRows() As Integer
        Dim RE() As Integer = RowEdges()
        Dim N As Integer = 0
        For i As Integer = FirstRow To lclRows - 1
            If RE(i + 1) > Height Then Exit For
            N += 1
        Next
        Return Math.Max(1, N)
    End Function
#End Region

#Region "Selection"
    ''' <summary>Unselects the cells SelectCell selected and repaints those in view on G.</summary>
    Public Sub ClearSelection(ByVal G As Graphics)
        For Each C As iCell In lclSelected
            C.isSelected = False
            If C.isVisible Then C.Draw(G)
        Next
        lclSelected.Clear()
    End Sub
    ''' <summary>Sets the cell's isSelected to Selected and repaints it on G when in view.</summary>
    Public Sub SelectCell(ByVal C As iCell, ByVal Selected As Boolean, ByVal G As Graphics)
        C.isSelected = Selected
        If Selected Then lclSelected.Add(C)
        If C.isVisible Then C.Draw(G)
    End Sub
#End Region

#Region "Rendering"
    ''' <summary>
    ''' Width×Height (with SrcG's resolution): the cells in view at Zoom, each clipped to its slot,
    ''' then the title in TitleStyle (outlined when its BorderWidth is set), then the border.
    ''' </summary>
    Default Public Overridable ReadOnly Property toBitMap(ByVal SrcG As Graphics) As Bitmap
        Get
            Dim BM As New Bitmap(Math.Max(1, Width), Math.Max(1, Height), SrcG)
            Dim T As Integer = TitleHeight()
            Dim RE() As Integer = RowEdges()
            Dim CE() As Integer = ColEdges()
            Using G As Graphics = Graphics.FromImage(BM)
                G.Clear(Color.White)
                For R As Integer = 0 To lclRows - 1
                    If R >= HeaderRows And R < FirstRow Then Continue For
                    If RE(R) >= Height Then Exit For
                    For C As Integer = 0 To lclColumns - 1
                        If C >= HeaderColumns And C < FirstCol Then Continue For
                        If CE(C) >= Width Then Exit For
                        If lclCells(R, C) Is Nothing Then Continue For
                        G.SetClip(Rectangle.Intersect(Pane(R, C, RE, CE), Rectangle.FromLTRB(CE(C), RE(R), EndOf(CE, C, HeaderColumns, FirstCol), EndOf(RE, R, HeaderRows, FirstRow))))
                        Using CB As Bitmap = lclCells(R, C).toBitMap(G)
                            G.DrawImage(CB, CE(C), RE(R), CB.Width, CB.Height)
                        End Using
                    Next
                Next
                G.ResetClip()
                If T > 0 Then
                    Dim TR As New Rectangle(0, 0, Width, T)
                    G.FillRectangle(TitleStyle.BackColor, TR)
                    Using F As Font = SimpleStyle.MakeFont(TitleStyle, 1)
                        G.DrawString(TitleText, F, TitleStyle.ForeColor, TR, TitleStyle.StringFormat)
                    End Using
                    If TitleStyle.BorderWidth > 0 Then
                        Using P As New Pen(TitleStyle.BorderColor, TitleStyle.BorderWidth)
                            G.DrawRectangle(P, 0, 0, Width - 1, T - 1)
                        End Using
                    End If
                End If
                If BorderWidth > 0 Then
                    Using P As New Pen(BorderColor, BorderWidth)
                        P.Alignment = Drawing2D.PenAlignment.Inset
                        G.DrawRectangle(P, 0, 0, Width - 1, Height - 1)
                    End Using
                End If
            End Using
            Return BM
        End Get
    End Property

    ''' <summary>Outlines columns First to Last from the header row down, on the grid's bitmap G.</summary>
    Public Sub DrawRectangle_WholeColumn(ByVal First As Integer, ByVal Last As Integer, ByVal P As Pen, ByVal G As Graphics)
        OnBody(G, Sub() G.DrawRectangle(P, toRectangle(0, First, lclRows - 1, Last, True)))
    End Sub
    ''' <summary>Outlines rows First to Last across the whole width, on the grid's bitmap G.</summary>
    Public Sub DrawRectangle_WholeRow(ByVal First As Integer, ByVal Last As Integer, ByVal P As Pen, ByVal G As Graphics)
        OnBody(G, Sub() G.DrawRectangle(P, toRectangle(First, 0, Last, lclColumns - 1, True)))
    End Sub
    ''' <summary>A line across the grid along the top edge of row Index, where a row was deleted.</summary>
    Public Sub Alt_DrawLine_WholeRow(ByVal Index As Integer, ByVal P As Pen, ByVal G As Graphics)
        Dim Y As Integer = toRectangle(Index, 0, Index, 0, True).Top
        OnBody(G, Sub() G.DrawLine(P, 0, Y, Width, Y))
    End Sub
    ''' <summary>A line down the grid along the left edge of column Index, where a column was deleted.</summary>
    Public Sub Alt_DrawLine_WholeColumn(ByVal Index As Integer, ByVal P As Pen, ByVal G As Graphics)
        Dim X As Integer = toRectangle(0, Index, 0, Index, True).Left
        OnBody(G, Sub() G.DrawLine(P, X, 0, X, Height))
    End Sub
    ''' <summary>Strikes the range R1,C1:R2,C2 from its top left to its bottom right corner.</summary>
    Public Sub DrawLine_Range(ByVal R1 As Integer, ByVal C1 As Integer, ByVal R2 As Integer, ByVal C2 As Integer, ByVal P As Pen, ByVal G As Graphics)
        Dim R As Rectangle = toRectangle(R1, C1, R2, C2, True)
        OnBody(G, Sub() G.DrawLine(P, R.Left, R.Top, R.Right, R.Bottom))
    End Sub
    ''' <summary>Runs a drawing clipped to the grid below its title.</summary>
    Private Sub OnBody(ByVal G As Graphics, ByVal Paint As Action)
        Dim T As Integer = TitleHeight()
        G.SetClip(New Rectangle(0, T, Width, Height - T))
        Paint()
        G.ResetClip()
    End Sub
#End Region
End Class
