''' <summary>The change log of a workbook, oldest entry first.</summary>
Public Class XLChangeLog
    Public ReadOnly Property Items As New List(Of XLChangeLogItem)

    Public Sub Add(ByVal item As XLChangeLogItem)
        Items.Add(item)
    End Sub

    ''' <summary>
    ''' The newest entry whose value is the workbook's own path as last saved by the add-in: a
    ''' save, save as or open entry (a backup entry holds the backup's path). Nothing when none.
    ''' </summary>
    Public Function GetLastSaveEvent() As XLChangeLogItem
        Return Items.LastOrDefault(Function(I) I.LogEntry = XLChangeLogItem.LogEntryType.sSave OrElse
            I.LogEntry = XLChangeLogItem.LogEntryType.sSaveAs OrElse I.LogEntry = XLChangeLogItem.LogEntryType.oOpenFile)
    End Function

    ''' <summary>The newest entry of that type, or Nothing.</summary>
    Public Function GetLastOf(ByVal type As XLChangeLogItem.LogEntryType) As XLChangeLogItem
        Return Items.LastOrDefault(Function(I) I.LogEntry = type)
    End Function

    ''' <summary>
    ''' A new log with the insert and delete entries dated between the two dates, bounds included,
    ''' in either order.
    ''' </summary>
    Public Function GetInsertDeleteItems(ByVal fromDate As Date, ByVal toDate As Date) As XLChangeLog
        If fromDate > toDate Then
            Dim D As Date = fromDate
            fromDate = toDate
            toDate = D
        End If
        Dim Result As New XLChangeLog
        For Each I As XLChangeLogItem In Items
            If I.isInsertDelete AndAlso I.LogDate >= fromDate AndAlso I.LogDate <= toDate Then Result.Add(I)
        Next
        Return Result
    End Function
End Class

''' <summary>
''' One log entry. On a log sheet it is four cells: Date, Type (TypeString), Value, User; or, in
''' the Ob form, the same four with the type as its number (ObType).
''' </summary>
Public Class XLChangeLogItem
    Public Enum LogEntryType
        nInsertRange = 1
        nInsertColumns = 2
        dDeleteRange = 3
        dDeleteColumns = 4
        oOpenFile = 5
        bBackUp = 6
        sSave = 7
        sSaveAs = 8
    End Enum

    Private Shared ReadOnly TypeNames() As String = {"", "nInsertRange", "nInsertColumns", "dDeleteRange", "dDeleteColumns", "oOpenFile", "bBackUp", "sSave", "sSaveAs"}

    Public Sub New()
    End Sub

    Public Sub New(ByVal logDate As Date, ByVal logEntry As LogEntryType, ByVal logValue As String, ByVal logUser As String)
        Me.LogDate = logDate
        Me.LogEntry = logEntry
        Me.LogValue = logValue
        Me.LogUser = logUser
    End Sub

    Public Property LogDate As Date
    Public Property LogEntry As LogEntryType
    ''' <summary>A full path (open, backup, save entries) or an A1 range like Sheet1!$A$1:$B$2.</summary>
    Public Property LogValue As String = ""
    Public Property LogUser As String = ""

    ''' <summary>The type's member name, e.g. "sSave"; setting an unknown text throws.</summary>
    Public Property TypeString As String
        Get
            Return TypeNames(LogEntry)
        End Get
        Set(ByVal value As String)
            Dim I As Integer = Array.IndexOf(TypeNames, value)
            If I < 1 Then Throw New ArgumentException("Unknown log entry type: " & value)
            LogEntry = I
        End Set
    End Property

    Public Property ObDate As Date
        Get
            Return LogDate
        End Get
        Set(ByVal value As Date)
            LogDate = value
        End Set
    End Property

    ''' <summary>The type as its number.</summary>
    Public Property ObType As Integer
        Get
            Return LogEntry
        End Get
        Set(ByVal value As Integer)
            LogEntry = value
        End Set
    End Property

    Public Property ObValue As String
        Get
            Return LogValue
        End Get
        Set(ByVal value As String)
            LogValue = value & ""
        End Set
    End Property

    Public Property ObUser As String
        Get
            Return LogUser
        End Get
        Set(ByVal value As String)
            LogUser = value & ""
        End Set
    End Property

    Friend Function isInsertDelete() As Boolean
        Return LogEntry >= LogEntryType.nInsertRange AndAlso LogEntry <= LogEntryType.dDeleteColumns
    End Function

    ''' <summary>
    ''' For an insert or delete entry, the first area of LogValue as an XLCellRef (Sheet unquoted);
    ''' Nothing for other entries and for values that are no reference (err~...).
    ''' </summary>
    Public Function toObject(ByVal translator As FormulaTranslator) As Object
        If Not isInsertDelete() Then Return Nothing
        Return translator.ParseA1(LogValue)
    End Function
End Class
