''' <summary>
''' Style of a worksheet cell: the SimpleStyle look with the text on one line, vertically centred.
''' Each cell gets its own instance, so alignment can be set per cell.
''' </summary>
Public Class SSACellStyle
    Inherits GrayBoxGrid.SimpleStyle

    Public Sub New()
        StringFormat.LineAlignment = StringAlignment.Center
        StringFormat.FormatFlags = StringFormatFlags.NoWrap
    End Sub
End Class
