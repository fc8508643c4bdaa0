Partial Class SSARangeName
    ''' <summary>
    ''' Marks what the name's definition holds (constant, error, links to other sheets or files).
    ''' </summary>
    Private Sub DrawAlternateCellIndicator(ByVal R As Rectangle, ByVal G As Graphics)
        CellMarks.DrawIndicators(R, G, hasConstant, hasError, hasExternalFileReference, hasExternalSheetReference)
    End Sub
    ''' <summary>
    ''' Marks how the name differs from the compared file. XLRangeName must be set.
    ''' </summary>
    Private Sub DrawChangeIndicators(ByVal R As Rectangle, ByVal G As Graphics)
        CellMarks.DrawChanges(R, G, FormulaChanged, ConstantChanged, wasInserted)
    End Sub
End Class
