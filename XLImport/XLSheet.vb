''' <summary>One worksheet of the file: its cells by 1-based position.</summary>
Public Class XLSheet
    Private ReadOnly lclCells As New Dictionary(Of Long, XLCell)
    ''' <summary>The cells in file order.</summary>
    Friend ReadOnly CellList As New List(Of XLCell)
    ''' <summary>The sheet-level names, by name (case-insensitive).</summary>
    Friend ReadOnly Names As New Dictionary(Of String, XLRangeName)(StringComparer.OrdinalIgnoreCase)

    Public Property SheetName As String = ""
    ''' <summary>The used extent: the file's expanded counts, at least the last cell; 0 when empty.</summary>
    Public Property Rows As Integer
    Public Property Columns As Integer
    ''' <summary>True when the compared file has no sheet of this name.</summary>
    Public Property wasInserted As Boolean
    Public Property Translator As FormulaTranslator

    ''' <summary>The cell at (row, column), 1-based, or Nothing where the sheet has none.</summary>
    Public ReadOnly Property Cell(ByVal row As Integer, ByVal column As Integer) As XLCell
        Get
            Dim C As XLCell = Nothing
            lclCells.TryGetValue(CLng(row) * 65536 + column, C)
            Return C
        End Get
    End Property

    Friend Sub Add(ByVal C As XLCell)
        lclCells(CLng(C.Address.Row) * 65536 + C.Address.Column) = C
        CellList.Add(C)
        Rows = Math.Max(Rows, C.Address.Row)
        Columns = Math.Max(Columns, C.Address.Column)
    End Sub

    ''' <summary>The last row that holds a cell (Rows may be larger: formatted empty rows).</summary>
    Public Function LastPopulatedRow() As Integer
        Return If(CellList.Count = 0, 0, CellList.Max(Function(C) C.Address.Row))
    End Function

    Public Function LastPopulatedColumn() As Integer
        Return If(CellList.Count = 0, 0, CellList.Max(Function(C) C.Address.Column))
    End Function

    ''' <summary>The other cells of this sheet with the same R1C1 formula; empty for a constant.</summary>
    Public Function MatchingFormulas(ByVal cell As XLCell) As ArrayList
        Dim Result As New ArrayList
        If cell Is Nothing OrElse cell.Formula = "" Then Return Result
        For Each C As XLCell In CellList
            If C IsNot cell AndAlso C.Formula = cell.Formula Then Result.Add(C)
        Next
        Return Result
    End Function

    ''' <summary>Clears the comparison marks of the sheet and its cells.</summary>
    Public Sub ClearAllAuditSettings()
        wasInserted = False
        For Each C As XLCell In CellList
            C.ClearMarks()
        Next
    End Sub
End Class
