' Stand-in for Office's object model (Microsoft.Office.Core), the real library cannot be had here.
' It offers the command bars, document properties and file dialog the add-in calls.

Namespace Microsoft.Office.Core

    Public Enum MsoFileDialogType
        msoFileDialogOpen = 1
        msoFileDialogSaveAs = 2
    End Enum

    Public Enum RibbonControlSize
        RibbonControlSizeLarge = 1
    End Enum

    Friend Module Lookup
        ''' <summary>An item by its name (case-insensitive) or its 1-based number; a missing name throws.</summary>
        Public Function Find(Of T)(ByVal items As IList(Of T), ByVal index As Object, ByVal name As Func(Of T, String)) As T
            If TypeOf index Is String Then
                For Each i As T In items
                    If String.Equals(name(i), index, StringComparison.OrdinalIgnoreCase) Then Return i
                Next
                Throw New ArgumentException("The item """ & CStr(index) & """ is not found.")
            End If
            Return items(CInt(index) - 1)
        End Function
    End Module

    Public Class CommandBars
        Friend ReadOnly List As New List(Of CommandBar)

        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                Return Find(List, Index, Function(b) b.Name)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Property Name As String
        Public ReadOnly Property Controls As New CommandBarControls

        Friend Sub New(ByVal name As String, ByVal ParamArray controls() As CommandBarControl)
            Me.Name = name
            Me.Controls.List.AddRange(controls)
        End Sub
    End Class

    Public Class CommandBarControls
        Friend ReadOnly List As New List(Of CommandBarControl)

        ''' <summary>A control by its caption, "&amp;" included; a missing caption throws.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarControl
            Get
                Return Find(List, Index, Function(c) c.Caption)
            End Get
        End Property
    End Class

    Public Class CommandBarControl
        Public ReadOnly Property Caption As String

        Friend Sub New(ByVal caption As String)
            Me.Caption = caption
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        Public ReadOnly Property Controls As New CommandBarControls

        Friend Sub New(ByVal caption As String, ByVal ParamArray controls() As CommandBarControl)
            MyBase.New(caption)
            Me.Controls.List.AddRange(controls)
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Friend Sub New(ByVal caption As String)
            MyBase.New(caption)
        End Sub

        ''' <summary>Clicks the button: raises Click. There is no built-in command behind it.</summary>
        Public Sub Execute()
            ' A handler's CancelDefault is dropped here, while in Office setting it True stops the
            ' control's built-in action.
            Dim cancel As Boolean = False
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

    ''' <summary>Built-in document properties by name: "Author", "Last Author", "Creation Date", "Last Save Time".</summary>
    Public Class DocumentProperties
        Friend Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                ' Each lookup wraps the stored value in a new DocumentProperty whose Value cannot
                ' be set, whereas Office's DocumentProperty.Value can be; a name with no stored
                ' value throws KeyNotFoundException from the dictionary.
                Return New DocumentProperty(Values(CStr(Index)))
            End Get
        End Property
    End Class

    Public Class DocumentProperty
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Office's file dialog, shown as a Windows Forms file dialog.</summary>
    Public Class FileDialog
        Private Const SaveAsFilters As String = "Excel Workbook|*.xlsx|Excel Macro-Enabled Workbook|*.xlsm|Excel Binary Workbook|*.xlsb|" &
            "Excel 97-2003 Workbook|*.xls|Xml Data|*.xml|Single File Web Page|*.mht;*.mhtml|Web Page|*.htm;*.html|Excel Template|*.xltx|" &
            "Excel Macro-Enabled Template|*.xltm|Excel 97-2003 Template|*.xlt|Text (Tab delimited)|*.txt|Unicode Text|*.txt|" &
            "XML Spreadsheet 2003|*.xml|Microsoft Excel 5.0/95 Workbook|*.xls|CSV (Comma delimited)|*.csv|Formatted Text (Space delimited)|*.prn|" &
            "Text (Macintosh)|*.txt|Text (MS-DOS)|*.txt|CSV (Macintosh)|*.csv|CSV (MS-DOS)|*.csv|DIF (Data Interchange Format)|*.dif|" &
            "SYLK (Symbolic Link)|*.slk|Excel Add-In|*.xlam|Excel 97-2003 Add-In|*.xla|OpenDocument Spreadsheet|*.ods"
        Private ReadOnly Kind As MsoFileDialogType
        Private ReadOnly Filter As String
        Private mFilterIndex As Integer = 1

        ''' <summary>
        ''' Kept but never handed to the Windows Forms dialog in Show, so only one file can be
        ''' chosen, unlike Office, where True lets the user pick several.
        ''' </summary>
        Public Property AllowMultiSelect As Boolean
        Public Property InitialFileName As String = ""
        Public ReadOnly Property Filters As New FileDialogFilters
        Public ReadOnly Property SelectedItems As New FileDialogSelectedItems

        Friend Sub New(ByVal kind As MsoFileDialogType)
            Me.Kind = kind
            Filter = If(kind = MsoFileDialogType.msoFileDialogSaveAs, SaveAsFilters, "All Files|*.*")
            Dim p() As String = Filter.Split("|"c)
            For i As Integer = 0 To p.Length - 1 Step 2
                Filters.List.Add(New FileDialogFilter(p(i), p(i + 1)))
            Next
        End Sub

        ''' <summary>1-based index into Filters of the filter chosen.</summary>
        Public ReadOnly Property FilterIndex As Integer
            Get
                ' Read-only here; in Office, FilterIndex can also be set to choose the filter
                ' shown first.
                Return mFilterIndex
            End Get
        End Property

        ''' <summary>Shows the dialog; -1 when the user chose a file (SelectedItems(1)), 0 otherwise.</summary>
        Public Function Show() As Integer
            Dim d As System.Windows.Forms.FileDialog
            If Kind = MsoFileDialogType.msoFileDialogSaveAs Then d = New System.Windows.Forms.SaveFileDialog Else d = New System.Windows.Forms.OpenFileDialog
            Using d
                d.Filter = Filter
                If InitialFileName <> "" Then
                    d.InitialDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(InitialFileName)) ' a never saved workbook: the current folder
                    d.FileName = IO.Path.GetFileName(InitialFileName)
                    Dim ext As String = "*" & IO.Path.GetExtension(InitialFileName).ToLowerInvariant()
                    d.FilterIndex = Filters.List.FindIndex(Function(f) f.Extensions.Split(";"c).Contains(ext)) + 1
                End If
                If d.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return 0
                If d.FilterIndex > 0 Then mFilterIndex = d.FilterIndex
                SelectedItems.List.Clear()
                SelectedItems.List.AddRange(d.FileNames)
                Return -1
            End Using
        End Function
    End Class

    Public Class FileDialogSelectedItems
        Friend ReadOnly List As New List(Of String)

        ''' <summary>The chosen files from item 1 on, as Office counts them.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As String
            Get
                Return List(Index - 1)
            End Get
        End Property
    End Class

    Public Class FileDialogFilters
        Friend ReadOnly List As New List(Of FileDialogFilter)

        ''' <summary>
        ''' Not the default member here, so Filters(1) does not compile against it as it does with
        ''' Office; Filters.Item(1) is needed.
        ''' </summary>
        Public ReadOnly Property Item(ByVal Index As Integer) As FileDialogFilter
            Get
                Return List(Index - 1)
            End Get
        End Property
    End Class

    Public Class FileDialogFilter
        Public ReadOnly Property Description As String
        Public ReadOnly Property Extensions As String

        Friend Sub New(ByVal description As String, ByVal extensions As String)
            Me.Description = description
            Me.Extensions = extensions
        End Sub
    End Class

End Namespace
