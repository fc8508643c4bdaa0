Imports System.Drawing
Imports System.Windows.Forms
Imports GrayBoxGrid
Imports Xunit

''' <summary>
''' A grid at (10,20), 200×100, no title, one header row and column, columns 40 wide and rows 10
''' high: header column x 0-40, data column c at 40*c; header row y 0-10, data row r at 10*r.
''' </summary>
Public Class GridTests
    ''' <summary>
    ''' Builds the grid the class summary describes. It has DataRows data rows under one header row
    ''' and six columns: one header column plus five data columns. Each cell is a SimpleCell whose
    ''' value is its "row,column" text. The five data columns start at 40, so the last one starts at
    ''' x 200, the right edge, and only comes into view after a scroll.
    ''' </summary>
    Private Shared Function MakeGrid(ByVal DataRows As Integer) As GBGrid2
        Dim G As New GBGrid2
        G.Left = 10 : G.Top = 20 : G.Width = 200 : G.Height = 100
        ' Rows counts the header row, so MakeGrid(10) holds rows 0 to 10, and row 10 starts at y
        ' 100, the bottom edge.
        G.Rows = DataRows + 1 : G.Columns = 6
        G.HeaderRows = 1 : G.HeaderColumns = 1
        For R As Integer = 0 To G.Rows - 1
            G.RowHeight(R) = 10
            For C As Integer = 0 To G.Columns - 1
                G.ColumnWidth(C) = 40
                Dim SC As New SimpleCell
                SC.CellValue = R & "," & C
                SC.Width = 40 : SC.Height = 10
                G.Cell(R, C) = SC
            Next
        Next
        Return G
    End Function

    <Fact>
    Public Sub HitTestingAndVisibilityFollowScrollAndZoom()
        Dim G As GBGrid2 = MakeGrid(10)
        ' Client (55,35) minus the grid's origin (10,20) gives the local point. Column 1 spans x
        ' 40 to 80 and row 1 spans y 10 to 20.
        Dim P As New Point(55, 35)              ' local (45,15): column 1, row 1
        Assert.Same(G.Cell(1, 1), G.GetCellAt(P))
        ' Points over a header cell or outside the grid give Nothing. G.Right is 210, which is
        ' local x 200, so the right edge itself counts as outside.
        Assert.Null(G.GetCellAt(New Point(15, 35)))     ' header column
        Assert.Null(G.GetCellAt(New Point(55, 25)))     ' header row
        Assert.Null(G.GetCellAt(New Point(5, 5)))       ' outside
        Assert.Null(G.GetCellAt(New Point(G.Right, 35)))
        ' A cell counts as visible only when it starts inside the view. Cell (9,4) spans y 90-100
        ' and x 160-200.
        Assert.True(G.isVisibleCell(9, 4))
        Assert.False(G.isVisibleCell(10, 1))            ' starts at the bottom edge
        Assert.False(G.isVisibleCell(1, 5))             ' starts at the right edge

        ' ScrollBy takes rows first, then columns. Two rows and one column put row 3 and column 2
        ' at the first data place.
        G.ScrollBy(2, 1)
        Assert.Same(G.Cell(3, 2), G.GetCellAt(P))
        Assert.False(G.isVisibleCell(2, 2))
        Assert.False(G.isVisibleCell(3, 1))
        Assert.True(G.isVisibleCell(3, 2))
        Assert.True(G.isVisibleCell(0, 0))              ' headers stay
        Assert.False(G.Cell(1, 1).isVisible)
        ' Row 10 now sits at local y 10 + (10 - 3) * 10 = 80, inside the view.
        Assert.True(G.Cell(10, 2).isVisible)

        G.ScrollBy(100, 100)                            ' stops at the last row and column
        Assert.Same(G.Cell(10, 5), G.GetCellAt(P))
        G.ScrollBy(-100, -100)
        Assert.Same(G.Cell(1, 1), G.GetCellAt(P))

        ' Zoom scales headers too. The header column is 20 wide and the header row 5 high, so x 45
        ' falls in column 2 (40-60) and y 15 starts row 3 (15-20).
        G.Zoom = 0.5                                    ' columns 20, rows 5: local (45,15)
        Assert.Same(G.Cell(3, 2), G.GetCellAt(P))
        Assert.True(G.isVisibleCell(10, 1))

        G.ScrollTo(8, 1)                                ' already in view: no move
        Assert.Same(G.Cell(3, 2), G.GetCellAt(P))
        G.Zoom = 1
        ' At full size row 10 starts on the bottom edge again, so it counts as out of view.
        G.ScrollTo(10, 1)                               ' out of view: becomes the first row
        Assert.Same(G.Cell(10, 1), G.GetCellAt(P))
        Assert.False(G.isVisibleCell(9, 1))
    End Sub

    <Fact>
    Public Sub RectanglesAreLocalOrClientPixels()
        ' The flag picks the frame. True gives pixels local to the grid; False gives client
        ' pixels, offset by the origin (10,20).
        Dim G As GBGrid2 = MakeGrid(10)
        Assert.Equal(New Rectangle(10, 20, 200, 100), G.toRectangle())
        Assert.Equal(New Rectangle(120, 20, 40, 10), G.GetRectangleForCell(2, 3, True))
        Assert.Equal(New Rectangle(130, 40, 40, 10), G.GetRectangleForCell(2, 3, False))
        Assert.Equal(G.GetRectangleForCell(2, 3, False), G.Cell(2, 3).toRectangle)
        ' The arguments are the first row and column, then the last row and column. Rows 1-2 and
        ' columns 1-3 span y 10-30 and x 40-160.
        Assert.Equal(Rectangle.FromLTRB(40, 10, 160, 30), G.toRectangle(1, 1, 2, 3, True))
        Assert.Equal(New Rectangle(0, 0, 40, 10), G.GetRectangleForCell(0, 0, True))

        ' After this scroll, row r sits at 10 * r - 30 and data column c at 40 * c - 40, while
        ' header cells keep their place.
        G.ScrollBy(3, 1)
        Assert.Equal(New Rectangle(80, -10, 40, 10), G.GetRectangleForCell(2, 3, True))
        Assert.Equal(New Rectangle(40, 10, 40, 10), G.GetRectangleForCell(4, 2, True))
        Assert.True(G.Cell(1, 1).toRectangle.Bottom <= G.Top)    ' scrolled away: above the grid
        Assert.Equal(New Rectangle(40, 0, 40, 10), G.GetRectangleForCell(0, 2, True))

        G.ScrollBy(-3, -1)
        ' Cell (2,3) becomes 20 by 5 at local (60,10), which is client (70,30).
        G.Zoom = 0.5
        Assert.Equal(New Rectangle(60, 10, 20, 5), G.GetRectangleForCell(2, 3, True))
        Assert.Equal(New Rectangle(70, 30, 20, 5), G.Cell(2, 3).toRectangle)
    End Sub

    <Fact>
    Public Sub KeysScrollAndReportUse()
        ' Thirty rows leave room for a full page, which MakeGrid(10) could not scroll.
        Dim G As GBGrid2 = MakeGrid(30)
        ' Arrow keys scroll one row or column and return True. Keys.A returns False and leaves the
        ' view alone.
        Assert.True(G.HandleKeyDown(Keys.Down, False, False, False))
        Assert.False(G.isVisibleCell(1, 1))
        Assert.True(G.isVisibleCell(2, 1))
        Assert.True(G.HandleKeyDown(Keys.Right, False, False, False))
        Assert.False(G.isVisibleCell(2, 1))
        Assert.True(G.isVisibleCell(2, 2))
        Assert.False(G.HandleKeyDown(Keys.A, False, False, False))
        Assert.True(G.isVisibleCell(2, 2))

        ' The data area is 100 - 10 = 90 pixels high, so a page is nine rows: the first row goes
        ' from 2 to 11.
        Assert.True(G.HandleKeyDown(Keys.PageDown, False, False, False))   ' 9 whole rows in view
        Assert.False(G.isVisibleCell(10, 2))
        Assert.True(G.isVisibleCell(11, 2))
        Assert.True(G.HandleKeyDown(Keys.PageUp, False, False, False))
        Assert.True(G.isVisibleCell(2, 2))
        ' Left and Up undo the earlier scrolls, so the second Up has nothing left to scroll.
        Assert.True(G.HandleKeyDown(Keys.Left, False, False, False))
        Assert.True(G.HandleKeyDown(Keys.Up, False, False, False))
        Assert.True(G.HandleKeyDown(Keys.Up, False, False, False))         ' at the top: used, no move
        Assert.True(G.isVisibleCell(1, 1))
    End Sub

    <Fact>
    Public Sub SelectionMarksAndRepaintsCells()
        Dim G As GBGrid2 = MakeGrid(10)
        Using Screen As New Bitmap(300, 200), SG As Graphics = Graphics.FromImage(Screen)
            SG.Clear(Color.White)
            Dim A As iCell = G.Cell(1, 1), B As iCell = G.Cell(2, 3)
            ' Selecting with True keeps the earlier selection, so both cells end up selected.
            G.SelectCell(A, True, SG)
            G.SelectCell(B, True, SG)
            Assert.True(A.isSelected And B.isSelected)
            ' toRectangle is in client pixels, the frame the mark is painted in.
            Dim R As Rectangle = A.toRectangle
            Dim Mark As Color = Screen.GetPixel(R.X + 1, R.Y + 1)
            Assert.NotEqual(Color.White.ToArgb, Mark.ToArgb)          ' painted at its client place
            ' ClearSelection unmarks both cells and repaints them, so the pixel loses the mark
            ' colour.
            G.ClearSelection(SG)
            Assert.False(A.isSelected Or B.isSelected)
            Assert.NotEqual(Mark.ToArgb, Screen.GetPixel(R.X + 1, R.Y + 1).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub BitmapShowsViewTitleBorderAndMarks()
        Dim G As GBGrid2 = MakeGrid(10)
        ' A red, borderless style with empty text leaves the cell's centre pure red.
        Dim Red As New SimpleStyle With {.BackColor = Brushes.Red, .BorderWidth = 0}
        CType(G.Cell(3, 2), SimpleCell).Style = Red
        G.Cell(3, 2).CellValue = ""
        G.BorderColor = Color.Blue : G.BorderWidth = 1
        ' The 1 by 1 bitmap only supplies a Graphics. G(SG) returns a new bitmap the size of the
        ' grid, whatever the zoom.
        Using Src As New Bitmap(1, 1), SG As Graphics = Graphics.FromImage(Src)
            Dim Centre = Function(R As Rectangle) New Point(R.X + R.Width \ 2, R.Y + R.Height \ 2)
            G.ScrollBy(2, 1)
            G.Zoom = 0.5
            ' Cell (3,2) is now the first data cell, spanning local x 20-40 and y 5-10, with its
            ' centre at (30,7).
            Dim C As Point = Centre(G.GetRectangleForCell(3, 2, True))
            Using BM As Bitmap = G(SG)
                Assert.Equal(New Size(200, 100), BM.Size)
                Assert.Equal(Color.Red.ToArgb, BM.GetPixel(C.X, C.Y).ToArgb)
                Assert.Equal(Color.Blue.ToArgb, BM.GetPixel(0, 50).ToArgb)
            End Using

            ' A title adds a band at the top. Rows move below it, hit-testing over the band finds
            ' no cell, and the client rectangles move with the rows.
            G.TitleText = "Sheet1"
            G.TitleStyle.BackColor = Brushes.Lime
            G.TitleStyle.BorderWidth = 0
            Dim Below As Rectangle = G.GetRectangleForCell(0, 1, True)
            Assert.True(Below.Top > 5)                                  ' rows start under the title
            Assert.Null(G.GetCellAt(New Point(G.Left + 100, G.Top + 2)))
            Assert.Same(G.Cell(3, 2), G.GetCellAt(Centre(G.GetRectangleForCell(3, 2, False))))
            C = Centre(G.GetRectangleForCell(3, 2, True))
            Dim RowTop As Integer = G.GetRectangleForCell(4, 1, True).Top
            Using BM As Bitmap = G(SG), BG As Graphics = Graphics.FromImage(BM)
                Assert.Equal(Color.Lime.ToArgb, BM.GetPixel(100, 2).ToArgb)
                Assert.Equal(Color.Red.ToArgb, BM.GetPixel(C.X, C.Y).ToArgb)
                ' The line runs along the top edge of row 4. A pixel on that edge turns black; one
                ' three pixels lower does not.
                G.Alt_DrawLine_WholeRow(4, New Pen(Color.Black, 2), BG)
                Assert.Equal(Color.Black.ToArgb, BM.GetPixel(150, RowTop).ToArgb)
                Assert.NotEqual(Color.Black.ToArgb, BM.GetPixel(150, RowTop + 3).ToArgb)
            End Using
        End Using
    End Sub
End Class
