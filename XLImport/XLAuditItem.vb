''' <summary>
''' What a cell and a defined name share: the formula, its A1 display, the links to other items,
''' the content marks and the marks a comparison with an older file sets.
''' </summary>
Public MustInherit Class XLAuditItem
    ''' <summary>The formula as the file holds it (R1C1, with "="), or "" for a constant.</summary>
    Friend Formula As String = ""
    ''' <summary>The value as read, typed (Double, String, Boolean, Date); Nothing when none.</summary>
    Friend Raw As Object

    ''' <summary>The A1 formula with its "=", or the constant as text.</summary>
    Public Property DisplayFormula As String = ""
    ''' <summary>The value as displayed (a String), or Nothing when the file holds none.</summary>
    Public Property Value As Object
    ''' <summary>Direct precedents, each an XLCellRef.</summary>
    Public Property Precedents As New ArrayList
    ''' <summary>Direct dependents, each an XLCell or an XLRangeName.</summary>
    Public Property Dependents As New ArrayList

    ''' <summary>The compared file's DisplayFormula where it differs, else "".</summary>
    Public Property OldValue As String = ""
    Public Property FormulaChanged As Boolean
    Public Property ConstantChanged As Boolean
    ''' <summary>True when the compared file lacks this item.</summary>
    Public Property wasInserted As Boolean

    ''' <summary>The formula holds a number typed into it (for a name, also a plain constant).</summary>
    Public Property hasConstant As Boolean
    ''' <summary>The value is an error, or the formula holds #REF!.</summary>
    Public Property hasError As Boolean
    ''' <summary>The formula refers to another workbook.</summary>
    Public Property hasExternalFileRef As Boolean
    ''' <summary>The formula refers to a sheet other than the item's own (a sheet-level scope).</summary>
    Public Property hasExternalSheetRef As Boolean

    Friend Sub ClearMarks()
        OldValue = ""
        FormulaChanged = False
        ConstantChanged = False
        wasInserted = False
    End Sub

    ''' <summary>
    ''' Sets the comparison marks against the same item of the older file (Nothing when it lacks
    ''' it). A change between two items without references is a constant change.
    ''' </summary>
    Friend Sub CompareWith(ByVal Other As XLAuditItem)
        ClearMarks()
        wasInserted = Other Is Nothing
        If Other Is Nothing OrElse Other.DisplayFormula = DisplayFormula Then Return
        OldValue = Other.DisplayFormula
        ConstantChanged = Precedents.Count = 0 AndAlso Other.Precedents.Count = 0
        FormulaChanged = Not ConstantChanged
    End Sub
End Class

''' <summary>One cell of a sheet that holds a value or a formula.</summary>
Public Class XLCell
    Inherits XLAuditItem
    Public Property Address As XLAddress
    Public Property ParentSheet As XLSheet
End Class

''' <summary>A defined name, workbook-level (ParentObject is the XLFile) or sheet-level (the XLSheet).</summary>
Public Class XLRangeName
    Inherits XLAuditItem
    Public Property RangeName As String = ""
    Public Property ParentObject As Object
End Class

''' <summary>A 1-based cell position on a sheet.</summary>
Public Class XLAddress
    Public Sub New(ByVal row As Integer, ByVal column As Integer)
        Me.Row = row
        Me.Column = column
    End Sub
    Public ReadOnly Property Row As Integer
    Public ReadOnly Property Column As Integer

    ''' <summary>
    ''' The address without sheet, e.g. "B2". The cell argument is accepted for callers that pass
    ''' the cell itself; an address is absolute, so it changes nothing.
    ''' </summary>
    Public Function AddressA1(Optional ByVal cell As XLCell = Nothing) As String
        Return CommonFns.sharedCvtNumtoCol(Column) & Row
    End Function
End Class
