''' <summary>
''' Marks drawn over a sheet cell or a range-name cell, inside R (the zoomed cell rectangle of the
''' cell's bitmap). Content: red top-left = error, blue bottom-left = constant, purple bottom-right =
''' link to another file (else teal = link to another sheet). Changes against the compared file:
''' orange top-right = formula changed (else gold = constant changed), green border = inserted.
''' </summary>
Friend Module CellMarks
    Public Sub DrawIndicators(ByVal R As Rectangle, ByVal G As Graphics, ByVal hasConstant As Boolean, ByVal hasError As Boolean, ByVal hasExternalFileRef As Boolean, ByVal hasExternalSheetRef As Boolean)
        If hasError Then DrawCorner(R, G, Brushes.Red, False, False)
        If hasConstant Then DrawCorner(R, G, Brushes.RoyalBlue, False, True)
        If hasExternalFileRef Then
            DrawCorner(R, G, Brushes.Purple, True, True)
        ElseIf hasExternalSheetRef Then
            DrawCorner(R, G, Brushes.Teal, True, True)
        End If
    End Sub
    Public Sub DrawChanges(ByVal R As Rectangle, ByVal G As Graphics, ByVal FormulaChanged As Boolean, ByVal ConstantChanged As Boolean, ByVal wasInserted As Boolean)
        If FormulaChanged Then
            DrawCorner(R, G, Brushes.DarkOrange, True, False)
        ElseIf ConstantChanged Then
            DrawCorner(R, G, Brushes.Gold, True, False)
        End If
        If wasInserted Then
            Using P As New Pen(Color.LimeGreen, 2)
                G.DrawRectangle(P, R.Left + 1, R.Top + 1, R.Width - 2, R.Height - 2)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' A right-angled triangle in one corner, a third of the shorter side (2 to 6 pixels).
    ''' </summary>
    Private Sub DrawCorner(ByVal R As Rectangle, ByVal G As Graphics, ByVal B As Brush, ByVal atRight As Boolean, ByVal atBottom As Boolean)
        Dim S As Integer = Math.Max(2, Math.Min(6, Math.Min(R.Width, R.Height) \ 3))
        Dim X As Integer = If(atRight, R.Right, R.Left)
        Dim Y As Integer = If(atBottom, R.Bottom, R.Top)
        Dim DX As Integer = If(atRight, -S, S)
        Dim DY As Integer = If(atBottom, -S, S)
        G.FillPolygon(B, New Point() {New Point(X, Y), New Point(X + DX, Y), New Point(X, Y + DY)})
    End Sub
End Module
