Imports System.Drawing

''' <summary>
''' Look of a cell or a title. Colours to fill and write with are brushes; the border is a colour
''' and a width (0 draws none).
''' </summary>
Public Interface iStyle
    Property BackColor() As Brush
    Property ForeColor() As Brush
    Property BorderColor() As Color
    Property BorderWidth() As Integer
    Property FontSize() As Single
    Property Bold() As Boolean
    Property Italics() As Boolean
    Property NumberFormat() As String
    ''' <summary>Each style has its own instance, changed in place by the callers.</summary>
    Property StringFormat() As StringFormat
End Interface

''' <summary>
''' White background, black text, a 1-pixel light gray border, 8 points, its own StringFormat.
''' </summary>
Public Class SimpleStyle
    Implements iStyle

    Public Property BackColor() As Brush = Brushes.White Implements iStyle.BackColor
    Public Property ForeColor() As Brush = Brushes.Black Implements iStyle.ForeColor
    Public Property BorderColor() As Color = Color.LightGray Implements iStyle.BorderColor
    Public Property BorderWidth() As Integer = 1 Implements iStyle.BorderWidth
    Public Property FontSize() As Single = 8 Implements iStyle.FontSize
    Public Property Bold() As Boolean Implements iStyle.Bold
    Public Property Italics() As Boolean Implements iStyle.Italics
    ''' <summary>Applied to numeric cell text (VB Format), "" leaves the text as it is.</summary>
    Public Property NumberFormat() As String = "" Implements iStyle.NumberFormat
    Public Property StringFormat() As StringFormat = New StringFormat Implements iStyle.StringFormat

    ''' <summary>The font of this style at the given scale (never below 1 point).</summary>
    Public Shared Function MakeFont(ByVal S As iStyle, ByVal Zoom As Single) As Font
        Dim FS As FontStyle = FontStyle.Regular
        If S.Bold Then FS = FS Or FontStyle.Bold
        If S.Italics Then FS = FS Or FontStyle.Italic
        Return New Font(FontFamily.GenericSansSerif, Math.Max(1.0F, S.FontSize * Zoom), FS)
    End Function
End Class
