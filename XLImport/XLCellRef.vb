''' <summary>
''' One reference of a formula: a cell, a range, whole rows or columns, on this or another sheet,
''' in this or another workbook, or a defined name (RangeName set).
''' </summary>
Public Class XLCellRef
    ''' <summary>The sheet named in the reference, unquoted, or "" (then it is the Parent's sheet).</summary>
    Public Property Sheet As String = ""
    ''' <summary>The full path of the other workbook, or "" for this one.</summary>
    Public Property File As String = ""
    ''' <summary>The defined name the reference goes through, or "".</summary>
    Public Property RangeName As String = ""
    Public Property toRangeName As XLRangeName
    Public Property StartAddress As XLAddress
    ''' <summary>Nothing for a single cell (or a single whole row or column in R1C1, like R3).</summary>
    Public Property EndAddress As XLAddress
    Public Property isWholeRow As Boolean
    Public Property isWholeColumn As Boolean
    ''' <summary>The XLCell or XLRangeName whose formula holds the reference.</summary>
    Public Property Parent As Object
    ''' <summary>The reference as written in A1 form, with its sheet or file prefix.</summary>
    Public Property AddressStringA1 As String = ""
    ''' <summary>The sheet of this workbook the reference points into, when known.</summary>
    Friend SheetObj As XLSheet

    Public ReadOnly Property isCell As Boolean
        Get
            Return RangeName = "" AndAlso EndAddress Is Nothing AndAlso Not (isWholeRow Or isWholeColumn)
        End Get
    End Property

    ''' <summary>
    ''' For a cell: the XLCell, or Nothing. Otherwise: the existing cells of the range within the
    ''' sheet's extent, row by row, with Item(0) at the top-left and the last item at the
    ''' bottom-right corner (a blank XLCell, not part of the sheet, stands in for an empty corner);
    ''' Nothing when the range lies outside the sheet or in another workbook.
    ''' </summary>
    Public ReadOnly Property toCell As Object
        Get
            If SheetObj Is Nothing OrElse RangeName <> "" Then Return Nothing
            If isCell Then Return SheetObj.Cell(StartAddress.Row, StartAddress.Column)
            Dim R1, C1, R2, C2 As Integer
            Bounds(R1, C1, R2, C2)
            If R1 > R2 OrElse C1 > C2 Then Return Nothing
            Dim L As New ArrayList(ExistingCells())
            If L.Count = 0 OrElse L(0).Address.Row <> R1 OrElse L(0).Address.Column <> C1 Then L.Insert(0, Blank(R1, C1))
            If L(L.Count - 1).Address.Row <> R2 OrElse L(L.Count - 1).Address.Column <> C2 Then L.Add(Blank(R2, C2))
            Return L
        End Get
    End Property

    Private Function Blank(ByVal R As Integer, ByVal C As Integer) As XLCell
        Return New XLCell With {.ParentSheet = SheetObj, .Address = New XLAddress(R, C)}
    End Function

    ''' <summary>The rectangle of the reference, clipped to the sheet's Rows and Columns.</summary>
    Private Sub Bounds(ByRef R1 As Integer, ByRef C1 As Integer, ByRef R2 As Integer, ByRef C2 As Integer)
        Dim E As XLAddress = If(EndAddress, StartAddress)
        R1 = If(isWholeColumn, 1, Math.Min(StartAddress.Row, E.Row))
        R2 = If(isWholeColumn, SheetObj.Rows, Math.Min(Math.Max(StartAddress.Row, E.Row), SheetObj.Rows))
        C1 = If(isWholeRow, 1, Math.Min(StartAddress.Column, E.Column))
        C2 = If(isWholeRow, SheetObj.Columns, Math.Min(Math.Max(StartAddress.Column, E.Column), SheetObj.Columns))
    End Sub

    ''' <summary>The cells of this workbook the reference covers, row by row.</summary>
    Friend Function ExistingCells() As List(Of XLCell)
        Dim L As New List(Of XLCell)
        If SheetObj Is Nothing OrElse RangeName <> "" Then Return L
        Dim R1, C1, R2, C2 As Integer
        Bounds(R1, C1, R2, C2)
        For R As Integer = R1 To R2
            For C As Integer = C1 To C2
                Dim X As XLCell = SheetObj.Cell(R, C)
                If X IsNot Nothing Then L.Add(X)
            Next
        Next
        Return L
    End Function
End Class
