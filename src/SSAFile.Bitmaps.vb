Partial Class SSAFile
    ''' <summary>
    ''' Renders sheet i into SheetBitMaps(i) with the title size of its place (enlarged or
    ''' thumbnail). In a comparison the insert/delete entries are painted over it.
    ''' </summary>
    Private Sub RefreshSheetBitmap(ByVal i As Integer)
        SetTitleFontSize(i)
        If lclChangeLog Is Nothing Then
            SheetBitMaps(i) = lclSheets(i).toBitMap(lclG)
        Else
            SheetBitMaps(i) = lclSheets(i).toBitMap(lclG, lclChangeLog)
        End If
    End Sub
    ''' <summary>
    ''' Renders the range-name grid and the file-link grid, each only when it exists.
    ''' </summary>
    Private Sub RefreshRngandFileBitMaps()
        If lclRangeNameGrid IsNot Nothing Then RangeBitMap = lclRangeNameGrid.toBitMap(lclG)
        If lclFileLinksGrid IsNot Nothing Then FileBitMap = lclFileLinksGrid.toBitMap(lclG)
    End Sub
End Class
