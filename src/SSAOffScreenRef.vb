' Describes a small rectangle that points at one cell of a parent grid by row and column, or at a
' named range. It also carries a pen and a free tag for drawing. Position is stored as left, top,
' width and height, defaulting to 20 by 8 at the origin. Right and Bottom are derived edges whose
' setters move the box without resizing it. ToolTipText reads the parent grid's cell at Row and
' Column and builds its text from that cell's formula.
Imports XLImport
Public Class SSAOffscreenRef
#Region "Initialization"
    ''' <summary>
    ''' While this is Nothing, ToolTipText returns an empty string.
    ''' </summary>
    Private lclParentSheet As GrayBoxGrid.GBGrid2 = Nothing
    Private LclRow As Integer = 0
    Private lclCol As Integer = 0
    Private lclPen As Pen = Nothing
    Public Sub New()
    End Sub

#End Region

#Region "Properties"
    Public Property Parent() As GrayBoxGrid.GBGrid2
        Get
            Return lclParentSheet
        End Get
        Set(ByVal Value As GrayBoxGrid.GBGrid2)
            lclParentSheet = Value
        End Set
    End Property
    Public Property Row() As Integer
        Get
            Return LclRow
        End Get
        Set(ByVal Value As Integer)
            LclRow = Value
        End Set
    End Property
    Public Property Column() As Integer
        Get
            Return lclCol
        End Get
        Set(ByVal Value As Integer)
            lclCol = Value
        End Set
    End Property
    ''' <summary>
    ''' ToolTipText does not read this flag; it decides by the type of the parent's cell.
    ''' </summary>
    Public Property isRange() As Boolean
        Get
            Return lclisRange
        End Get
        Set(ByVal value As Boolean)
            lclisRange = Value
        End Set
    End Property
    Private lclRangeName As String = ""
    Public Property RangeName() As String
        Get
            Return lclRangeName
        End Get
        Set(ByVal value As String)
            lclRangeName = Value
        End Set
    End Property
    Public Property Pen() As Pen
        Get
            Return lclPen
        End Get
        Set(ByVal Value As Pen)
            lclPen = Value
        End Set
    End Property

    Private lclTag As Object = Nothing
    Public Property Tag() As Object
        Get
            Return lclTag
        End Get
        Set(ByVal value As Object)
            lclTag = Value
        End Set
    End Property
    Private lclisRange As Boolean = False
    ''' <summary>
    ''' For an SSACell, gives the column from CommonFns.sharedCvtNumtoCol, then the row number, "="
    ''' and the cell's display formula. For an SSARangeName, it uses this object's RangeName rather
    ''' than the cell's. Any other cell type gives "".
    ''' </summary>
    Public ReadOnly Property ToolTipText() As String
        Get
            If Parent IsNot Nothing Then
                Dim TC As GrayBoxGrid.iCell
                ' The cell at this position may be a header or plain cell, which falls through
                ' both type tests.
                TC = Parent.Cell(Row, Column)
                If TypeOf (TC) Is SSACell Then
                    Dim SC As SSACell = DirectCast(TC, SSACell)
                    Return CommonFns.sharedCvtNumtoCol(Column) & CStr(Row) & "=" & SC.XLCell.DisplayFormula
                ElseIf TypeOf (TC) Is SSARangeName Then
                    Dim RN As SSARangeName = DirectCast(TC, SSARangeName)
                    Return RangeName & "=" & RN.XLRangeName.DisplayFormula
                End If
            End If
            Return ""
        End Get
    End Property
#End Region
#Region "Dimensions"
    Private lclLeft As Integer = 0
    Private lclTop As Integer = 0
    Private lclWidth As Integer = 20
    Private lclHeight As Integer = 8
    ''' <summary>
    ''' The setter moves Top and keeps Height. For example, with height 8, setting Bottom to 100
    ''' puts Top at 92.
    ''' </summary>
    Public Property Bottom() As Integer
        Get
            Return lclTop + lclHeight
        End Get
        Set(ByVal Value As Integer)
            lclTop = Value - lclHeight
        End Set
    End Property
    ''' <summary>
    ''' Top is what is stored, so changing Height afterwards moves the bottom edge, not the top.
    ''' </summary>
    Public Property Height() As Integer
        Get
            Return lclHeight
        End Get
        Set(ByVal Value As Integer)
            lclHeight = Value
        End Set
    End Property
    Public Property Left() As Integer
        Get
            Return lclLeft
        End Get
        Set(ByVal Value As Integer)
            lclLeft = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter moves Left and keeps Width. For example, with width 20, setting Right to 50 puts
    ''' Left at 30.
    ''' </summary>
    Public Property Right() As Integer
        Get
            Return lclLeft + lclWidth
        End Get
        Set(ByVal Value As Integer)
            lclLeft = Value - lclWidth
        End Set
    End Property
    Public Property Top() As Integer
        Get
            Return lclTop
        End Get
        Set(ByVal Value As Integer)
            lclTop = Value
        End Set
    End Property
    Public Property Width() As Integer
        Get
            Return lclWidth
        End Get
        Set(ByVal Value As Integer)
            lclWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Right and Bottom here match Rectangle's own Right and Bottom, since both are the origin plus
    ''' the size.
    ''' </summary>
    Public ReadOnly Property toRectangle() As Rectangle
        Get
            Return New Rectangle(Left, Top, Width, Height)
        End Get
    End Property
#End Region

End Class
