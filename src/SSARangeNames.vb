' A one-column grid listing range names. Setting RangeNames rebuilds the rows, one SSARangeName
' cell per list item, or clears the rows for an empty list. FindRangeName looks a name up by its
' text, and ScrollToRangeName scrolls to the match. Every draw resets the column to the control's
' current width.
Imports XLImport
Public Class SSARangeNames
    Inherits GrayBoxGrid.GBGrid2

#Region "Initialization"
    Private lclRN As New ArrayList()

#End Region
#Region "Properties"
    Public Property RangeNames() As ArrayList
        Get
            Return lclRN
        End Get
        Set(ByVal Value As ArrayList)
            ' Every item must be an XLRangeName, or the conversion in InitializeList fails.
            lclRN = Value
            InitializeList()
        End Set
    End Property

    Private Sub InitializeList()
        ' An empty list clears the previous rows and cells.
        If lclRN.Count <= 0 Then
            Rows = 0
            Exit Sub
        End If
        Dim R As Integer
        Dim C As SSARangeName

        Rows = lclRN.Count
        Columns = 1
        HeaderColumns = 0
        ' The column spans the whole control, and each cell below is inset 2 pixels on each side.
        ColumnWidth(0) = Width
        HeaderRows = 0
        DfltCellStyle = New GrayBoxGrid.SimpleStyle
        DfltCellStyle.FontSize = 8
        DfltCellStyle.StringFormat.Alignment = StringAlignment.Near

        TitleStyle = New GrayBoxGrid.SimpleStyle
        TitleStyle.FontSize = 10
        TitleStyle.Italics = True
        TitleText = "Range Names"
        TitleStyle.StringFormat.Alignment = StringAlignment.Center

        For R = 0 To lclRN.Count - 1
            C = New SSARangeName
            C.Row = R
            C.Column = 0
            C.XLRangeName = CType(lclRN.Item(R), XLRangeName)
            C.Left = 2
            C.Width = Width - 4

            Cell(R, 0) = C
            RowHeight(R) = C.Height
        Next
    End Sub
    ''' <summary>
    ''' Scans rows in order and returns the first cell whose name equals RN under VB's = comparison,
    ''' or Nothing when none does.
    ''' </summary>
    Public Function FindRangeName(ByVal RN As String) As GrayBoxGrid.iCell
        Dim R As Integer
        Dim C As SSARangeName
        For R = 0 To lclRN.Count - 1
            C = CType(Cell(R, 0), SSARangeName)
            If C.XLRangeName.RangeName = RN Then
                Return C
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' N must exist in the list; when FindRangeName returns Nothing, reading Row throws.
    ''' </summary>
    Public Sub ScrollToRangeName(ByVal N As String)
        Dim RN As SSARangeName
        RN = CType(FindRangeName(N), SSARangeName)
        ScrollTo(RN.Row, 0)
    End Sub
#End Region
#Region "Rendering"
    Public Overrides ReadOnly Property toBitMap(ByVal SrcG As Drawing.Graphics) As Drawing.Bitmap
        Get
            ' Refitting here on each draw lets the column follow control resizes made after the
            ' list was built.
            ColumnWidth(0) = Width
            Return MyBase.toBitMap(SrcG)
        End Get
    End Property

#End Region
End Class
