Imports System.Drawing

''' <summary>
''' A cell of a GBGrid2. toRectangle is in the pixels of the control the grid sits on.
''' </summary>
Public Interface iCell
    Property Tag() As Object
    Property CellValue() As String
    Property Row() As Integer
    Property Column() As Integer
    Property Parent() As GBGrid2
    Property isSelected() As Boolean
    ''' <summary>True while the cell lies in its grid's scrolled view.</summary>
    ReadOnly Property isVisible() As Boolean
    ''' <summary>The cell's place on the grid's control; outside the grid when scrolled away.</summary>
    ReadOnly Property toRectangle() As Rectangle
    ''' <summary>The cell alone, at its grid's zoom.</summary>
    Default ReadOnly Property toBitMap(ByVal G As Graphics) As Bitmap
    ''' <summary>Paints the cell on the grid's control at its place.</summary>
    Sub Draw(ByVal G As Graphics)
End Interface

''' <summary>
''' A text cell. Left and Top are the caller's (unzoomed, relative to the grid's data area); where
''' the grid draws the cell comes from the slot it is stored in. Until set, Width is the column's
''' once the cell is in a grid (else measured from the text in the style's font, at least
''' MinWidth, so a column sized from a short header still shows its values) and Height is
''' measured from the font.
''' </summary>
Public Class SimpleCell
    Implements iCell

    Private lclStyle As iStyle = New SimpleStyle
    Private lclOwnStyle As Boolean = False
    Private lclWidth As Integer = -1
    Private lclHeight As Integer = -1
    ''' <summary>The slot the grid stores the cell in (set by GBGrid2.Cell).</summary>
    Friend GridRow As Integer
    Friend GridColumn As Integer

    Friend Shared ReadOnly MeasureG As Graphics = Graphics.FromImage(New Bitmap(1, 1))
    Private Const MinWidth As Integer = 48

    Public Overridable Property Tag() As Object Implements iCell.Tag
    Public Overridable Property CellValue() As String = "" Implements iCell.CellValue
    Public Property ToolTipText() As String = ""
    Public Property Row() As Integer Implements iCell.Row
    Public Property Column() As Integer Implements iCell.Column
    Public Overridable Property Parent() As GBGrid2 Implements iCell.Parent
    Public Overridable Property isSelected() As Boolean Implements iCell.isSelected
    Public Property Left() As Integer
    Public Property Top() As Integer

    ''' <summary>Setting a style makes it the cell's own; until then the grid's DfltCellStyle fonts it.</summary>
    Public Overridable Property Style() As iStyle
        Get
            Return lclStyle
        End Get
        Set(ByVal Value As iStyle)
            lclStyle = Value
            lclOwnStyle = True
        End Set
    End Property

    ''' <summary>Takes font size, bold, italics and text format from S unless the cell has a style of its own.</summary>
    Friend Sub AdoptStyle(ByVal S As iStyle)
        If lclOwnStyle Or S Is Nothing Then Exit Sub
        lclStyle.FontSize = S.FontSize
        lclStyle.Bold = S.Bold
        lclStyle.Italics = S.Italics
        lclStyle.StringFormat = New StringFormat(S.StringFormat)
    End Sub

    Public Property Width() As Integer
        Get
            If lclWidth >= 0 Then Return lclWidth
            If Parent IsNot Nothing Then Return Parent.ColumnWidth(GridColumn)
            Using F As Font = SimpleStyle.MakeFont(Style, 1)
                Return Math.Max(MinWidth, CInt(Math.Ceiling(MeasureG.MeasureString(DisplayText, F).Width)) + 4)
            End Using
        End Get
        Set(ByVal Value As Integer)
            lclWidth = Value
        End Set
    End Property
    Public Property Height() As Integer
        Get
            If lclHeight >= 0 Then Return lclHeight
            Using F As Font = SimpleStyle.MakeFont(Style, 1)
                Return CInt(Math.Ceiling(F.GetHeight(MeasureG))) + 2
            End Using
        End Get
        Set(ByVal Value As Integer)
            lclHeight = Value
        End Set
    End Property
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

    ''' <summary>The parent's zoom, 1 without a parent.</summary>
    Public Overridable ReadOnly Property Zoom() As Single
        Get
            If Parent Is Nothing Then Return 1
            Return Parent.Zoom
        End Get
    End Property

    Public ReadOnly Property isVisible() As Boolean Implements iCell.isVisible
        Get
            Return Parent IsNot Nothing AndAlso Parent.isVisibleCell(GridRow, GridColumn)
        End Get
    End Property

    ''' <summary>Client pixels of the grid's control; without a parent, Left/Top/Width/Height.</summary>
    Public ReadOnly Property toRectangle() As Rectangle Implements iCell.toRectangle
        Get
            If Parent Is Nothing Then Return New Rectangle(Left, Top, Width, Height)
            Return Parent.GetRectangleForCell(GridRow, GridColumn, False)
        End Get
    End Property

    ''' <summary>The cell's slot on its parent's bitmap (the one toBitMap of the grid makes).</summary>
    Protected ReadOnly Property BitmapRectangle() As Rectangle
        Get
            Return Parent.GetRectangleForCell(GridRow, GridColumn, True)
        End Get
    End Property

    ''' <summary>CellValue, through the style's NumberFormat when it is numeric.</summary>
    Protected Overridable ReadOnly Property DisplayText() As String
        Get
            Dim V As String = CellValue
            If Style.NumberFormat <> "" AndAlso IsNumeric(V) Then Return Format(CDbl(V), Style.NumberFormat)
            Return V
        End Get
    End Property

    ''' <summary>
    ''' Width×Height at Zoom: background, text, border; a selected cell gets a 2-pixel highlight
    ''' frame. Overrides draw their marks on the result (0,0 is the cell's top left).
    ''' </summary>
    Default Public Overridable ReadOnly Property toBitMap(ByVal G As Graphics) As Bitmap Implements iCell.toBitMap
        Get
            Dim Z As Single = Zoom
            Dim BM As New Bitmap(Math.Max(1, CInt(Width * Z)), Math.Max(1, CInt(Height * Z)))
            Using BG As Graphics = Graphics.FromImage(BM), F As Font = SimpleStyle.MakeFont(Style, Z)
                BG.FillRectangle(Style.BackColor, 0, 0, BM.Width, BM.Height)
                BG.DrawString(DisplayText, F, Style.ForeColor, New RectangleF(0, 0, BM.Width, BM.Height), Style.StringFormat)
                If Style.BorderWidth > 0 Then
                    Using P As New Pen(Style.BorderColor, Style.BorderWidth)
                        BG.DrawRectangle(P, 0, 0, BM.Width - 1, BM.Height - 1)
                    End Using
                End If
                If isSelected Then
                    Using P As New Pen(SystemColors.Highlight, 2)
                        BG.DrawRectangle(P, 1, 1, BM.Width - 2, BM.Height - 2)
                    End Using
                End If
            End Using
            Return BM
        End Get
    End Property

    ''' <summary>Paints toBitMap at toRectangle, clipped to the grid's part the cell belongs to.</summary>
    Public Overridable Sub Draw(ByVal G As Graphics) Implements iCell.Draw
        Dim R As Rectangle = toRectangle
        Using BM As Bitmap = toBitMap(G)
            If Parent IsNot Nothing Then G.SetClip(Parent.PaneRectangle(GridRow, GridColumn, False))
            G.DrawImage(BM, R.X, R.Y, BM.Width, BM.Height)
            G.ResetClip()
        End Using
    End Sub
End Class
