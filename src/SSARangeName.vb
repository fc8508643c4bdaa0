' A grid cell that displays one XLImport range name. Assigning XLRangeName copies the name into
' the shown value and the tag. The has… flags return False while no name is set, but the
' change-log properties pass straight through to the name object and need it set. Drawing first
' colors the cell by selection and insert state, renders the base bitmap, and then paints
' alternate-cell and change indicators over it. CenterCenterPoint and BestEdgePoint give anchor
' points on the cell's box for lines drawn toward other positions.
Imports XLImport
Public Class SSARangeName
    Inherits GrayBoxGrid.SimpleCell

#Region "Initialization"
    Private lclRN As XLImport.XLRangeName = Nothing

#End Region
#Region "Properties"
    Public Property XLRangeName() As XLImport.XLRangeName
        Get
            Return lclRN
        End Get
        Set(ByVal Value As XLImport.XLRangeName)
            ' Value must not be Nothing, because its RangeName is read at once.
            lclRN = Value
            CellValue = lclRN.RangeName
            Tag = lclRN
        End Set
    End Property
    Public ReadOnly Property hasConstant() As Boolean
        Get
            If XLRangeName Is Nothing Then Return False
            Return XLRangeName.hasConstant
        End Get
    End Property
    Public ReadOnly Property hasError() As Boolean
        Get
            If XLRangeName Is Nothing Then Return False
            Return XLRangeName.hasError
        End Get
    End Property
    Public ReadOnly Property hasExternalFileReference() As Boolean
        Get
            If XLRangeName Is Nothing Then Return False
            Return XLRangeName.hasExternalFileRef
        End Get
    End Property
    Public ReadOnly Property hasExternalSheetReference() As Boolean
        Get
            If XLRangeName Is Nothing Then Return False
            Return XLRangeName.hasExternalSheetRef
        End Get
    End Property

#End Region

#Region "Rendering"
    ''' <summary>
    ''' Style is altered in place, so these colors and borders stay on the cell after drawing. A
    ''' selected cell gets a slate-blue back, and an inserted one a 2-wide lime border. Otherwise
    ''' the border is 1-wide gray.
    ''' </summary>
    Default Overrides ReadOnly Property toBitMap(ByVal G As System.Drawing.Graphics) As System.Drawing.Bitmap
        Get
            If isSelected Then
                Style.BackColor = Brushes.SlateBlue
            Else
                Style.BackColor = Brushes.White
            End If
            If wasInserted Then
                Style.BorderWidth = 2
                Style.BorderColor = Color.LimeGreen
            Else
                Style.BorderWidth = 1
                Style.BorderColor = Color.Gray
            End If

            Dim Results As Bitmap
            Dim SrcG As Graphics

            ' The base bitmap is drawn with the style just set; a Graphics over that bitmap then
            ' receives the indicators.
            Results = MyBase.toBitMap(G)
            SrcG = Graphics.FromImage(Results)

            ' The indicator area is in zoomed pixels; for example, width 100 at Zoom 0.5 spans 50.
            Dim R As New Rectangle(0, 0, Width * Zoom, Height * Zoom)
            DrawAlternateCellIndicator(R, SrcG)
            DrawChangeIndicators(R, SrcG)
            ' Only the drawing surface is released; the bitmap goes to the caller.
            SrcG.Dispose()
            Return Results
        End Get
    End Property
    ''' <summary>
    ''' Compares the cell's center with fromPoint on each axis and returns the edge or corner of the
    ''' box facing it. For example, with center (50,20) and fromPoint (200,20), it gives (Right,
    ''' 20). If fromPoint is the center itself, the center is returned.
    ''' </summary>
    Public ReadOnly Property BestEdgePoint(ByVal fromPoint As Point) As Point
        Get
            Dim I As Integer
            Dim J As Integer
            I = CenterCenterPoint.X
            J = CenterCenterPoint.Y
            If I < fromPoint.X Then
                If J < fromPoint.Y Then
                    Return New Point(Right, Bottom)
                ElseIf J = fromPoint.Y Then
                    Return New Point(Right, J)
                ElseIf J > fromPoint.Y Then
                    Return New Point(Right, Top)
                End If
            ElseIf I = fromPoint.X Then
                If J < fromPoint.Y Then
                    Return New Point(I, Bottom)
                ElseIf J = fromPoint.Y Then
                    Return New Point(I, J)
                ElseIf J > fromPoint.Y Then
                    Return New Point(I, Top)
                End If
            ElseIf I > fromPoint.X Then
                If J < fromPoint.Y Then
                    Return New Point(Left, Bottom)
                ElseIf J = fromPoint.Y Then
                    Return New Point(Left, J)
                ElseIf J > fromPoint.Y Then
                    Return New Point(Left, Top)
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Width / 2 is a floating division, and the sum is narrowed to Integer with banker's rounding.
    ''' For example, Left 10 and Width 25 give 22.5, which rounds to 22.
    ''' </summary>
    Public ReadOnly Property CenterCenterPoint() As Point
        Get
            CenterCenterPoint = New Point(Left + Width / 2, Top + Height / 2)
        End Get
    End Property

#End Region

#Region "Change Log"
    ''' <summary>
    ''' These four properties read and write the XLRangeName object directly, so they need
    ''' XLRangeName to be set.
    ''' </summary>
    Public Property FormulaChanged() As Boolean
        Get
            Return XLRangeName.FormulaChanged
        End Get
        Set(ByVal Value As Boolean)
            XLRangeName.FormulaChanged = Value
        End Set
    End Property
    Public Property ConstantChanged() As Boolean
        Get
            Return XLRangeName.ConstantChanged
        End Get
        Set(ByVal Value As Boolean)
            XLRangeName.ConstantChanged = Value
        End Set
    End Property
    Public Property OldValue() As String
        Get
            Return XLRangeName.OldValue
        End Get
        Set(ByVal Value As String)
            XLRangeName.OldValue = Value
        End Set
    End Property
    ''' <summary>
    ''' toBitMap reads this to choose the lime insert border.
    ''' </summary>
    Public Property wasInserted() As Boolean
        Get
            Return XLRangeName.wasInserted
        End Get
        Set(ByVal Value As Boolean)
            XLRangeName.wasInserted = Value
        End Set
    End Property

#End Region
End Class
