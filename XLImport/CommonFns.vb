Public Class CommonFns
    ''' <summary>1 gives "A", 28 gives "AB", 703 gives "AAA".</summary>
    Public Shared Function sharedCvtNumtoCol(ByVal column As Integer) As String
        Dim S As String = ""
        While column > 0
            S = Chr(65 + (column - 1) Mod 26) & S
            column = (column - 1) \ 26
        End While
        Return S
    End Function

    ''' <summary>
    ''' Joins cells of one sheet and column on consecutive rows into one range reference. Other
    ''' items and lone cells are kept as they are.
    ''' </summary>
    Public Shared Function CollapseDependents(ByVal list As ArrayList) As ArrayList
        If list Is Nothing Then Return Nothing
        Dim Result As New ArrayList(list.ToArray().Where(Function(X) Not TypeOf X Is XLCell).ToArray())
        Dim Cells As List(Of XLCell) = list.OfType(Of XLCell)().OrderBy(Function(X) X.ParentSheet.SheetName).
            ThenBy(Function(X) X.Address.Column).ThenBy(Function(X) X.Address.Row).ToList()
        Dim I As Integer = 0
        While I < Cells.Count
            Dim F As XLCell = Cells(I)
            Dim J As Integer = I
            While J + 1 < Cells.Count AndAlso Cells(J + 1).ParentSheet Is F.ParentSheet AndAlso
                Cells(J + 1).Address.Column = F.Address.Column AndAlso Cells(J + 1).Address.Row = Cells(J).Address.Row + 1
                J += 1
            End While
            If J = I Then
                Result.Add(F)
            Else
                Dim L As XLCell = Cells(J)
                Result.Add(New XLCellRef With {.Sheet = F.ParentSheet.SheetName, .SheetObj = F.ParentSheet,
                    .StartAddress = F.Address, .EndAddress = L.Address,
                    .AddressStringA1 = F.ParentSheet.SheetName & "!" & F.Address.AddressA1 & ":" & L.Address.AddressA1})
            End If
            I = J + 1
        End While
        Return Result
    End Function

    ''' <summary>
    ''' Splits each range of this workbook into one reference per existing cell. Names, single
    ''' cells and references into other workbooks are kept as they are.
    ''' </summary>
    Public Shared Function UnCollapsePrecedents(ByVal list As ArrayList) As ArrayList
        If list Is Nothing Then Return Nothing
        Dim Result As New ArrayList
        For Each R As XLCellRef In list
            If R.isCell OrElse R.RangeName <> "" OrElse R.SheetObj Is Nothing Then
                Result.Add(R)
            Else
                For Each C As XLCell In R.ExistingCells()
                    Result.Add(New XLCellRef With {.Sheet = R.Sheet, .SheetObj = R.SheetObj, .Parent = R.Parent,
                        .StartAddress = C.Address, .AddressStringA1 = C.ParentSheet.SheetName & "!" & C.Address.AddressA1})
                Next
            End If
        Next
        Return Result
    End Function
End Class
