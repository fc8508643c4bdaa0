Partial Class SSAOffscreenRef
    ''' <summary>
    ''' The marker as a Width x Height bitmap: a white box outlined with Pen, labelled with the range
    ''' name or the cell address in the pen's colour. The caller draws it at Left, Top.
    ''' </summary>
    Default Public ReadOnly Property Marker(ByVal G As Graphics) As Bitmap
        Get
            Dim BM As New Bitmap(Width, Height)
            Using MG As Graphics = Graphics.FromImage(BM), F As New Font(FontFamily.GenericSansSerif, 5), B As New SolidBrush(Pen.Color)
                MG.Clear(Color.White)
                MG.DrawRectangle(Pen, 0, 0, Width - 1, Height - 1)
                Dim Label As String = RangeName
                If Label = "" Then Label = XLImport.CommonFns.sharedCvtNumtoCol(Column) & CStr(Row)
                MG.DrawString(Label, F, B, New RectangleF(1, 0, Width - 2, Height))
            End Using
            Return BM
        End Get
    End Property
End Class
