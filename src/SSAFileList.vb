''' <summary>
''' A one-column grid that lists file paths. Setting FileNames replaces the list and rebuilds every
''' row. Each path is stripped of invalid path and file-name characters. The cleaned path is then
''' shown by its file name, with the full cleaned path as tooltip and tag. It is drawn black when
''' the file exists on disk and gray otherwise. Each row takes its height from its own cell.
''' </summary>
Public Class SSAFileList
    Inherits GrayBoxGrid.GBGrid2

    Public Sub New()
    End Sub
    ''' <summary>
    ''' The getter hands out the live list, so adding to or removing from it does not refresh the
    ''' grid until the property is assigned again.
    ''' </summary>
    Public Property FileNames() As ArrayList
        Get
            Return lclList
        End Get
        Set(ByVal Value As ArrayList)
            lclList = Value
            lclTop = 0
            InitializeList()
        End Set
    End Property

    ''' <summary>
    ''' Starts empty, so the grid has zero rows until FileNames is set.
    ''' </summary>
    Private lclList As New ArrayList()
    Private lclTop As Integer = 0
    Private Sub InitializeList()
        Rows = lclList.Count
        Columns = 1
        HeaderColumns = 0
        HeaderRows = 0
        DfltCellStyle = New GrayBoxGrid.SimpleStyle
        DfltCellStyle.FontSize = 8
        DfltCellStyle.StringFormat.Alignment = StringAlignment.Near
        DfltCellStyle.StringFormat.FormatFlags = StringFormatFlags.NoWrap

        TitleStyle = New GrayBoxGrid.SimpleStyle
        TitleStyle.FontSize = 10
        TitleStyle.Italics = True
        ' Sized from the control's width at build time, leaving 2 pixels spare; a later resize
        ' does not change it.
        ColumnWidth(0) = Width - 2
        TitleText = "File Links"
        TitleStyle.StringFormat.Alignment = StringAlignment.Center

        Dim R As Integer
        Dim S As String
        Dim C As GrayBoxGrid.SimpleCell
        For R = 0 To lclList.Count - 1
            C = New GrayBoxGrid.SimpleCell
            ' Cleaning happens before the existence test, so a path with stray invalid characters
            ' is checked, shown and tagged in its cleaned form.
            S = CleanFilePath(CStr(lclList.Item(R)))
            ' File.Exists returns False rather than throwing for missing, malformed or
            ' inaccessible paths, so those rows turn gray.
            If IO.File.Exists(S) Then
                C.Style.ForeColor = Brushes.Black
            Else
                C.Style.ForeColor = Brushes.Gray
            End If
            C.CellValue = IO.Path.GetFileName(S)
            C.ToolTipText = S
            C.Tag = S
            Cell(R, 0) = C
            RowHeight(R) = C.Height
        Next
    End Sub
    ''' <summary>
    ''' Returns the text after the last backslash, for example "C:\a\b.xls" gives "b.xls". With no
    ''' backslash the input comes back whole, and forward slashes are not treated as separators
    ''' here.
    ''' </summary>
    Private Function SGGetFileName(ByVal F As String) As String
        Dim I As Integer
        I = F.LastIndexOf("\")
        If I >= 0 Then
            Return F.Substring(I + 1)
        End If
        Return F
    End Function

    ''' <summary>
    ''' Both character sets are read from System.IO.Path once per instance and reused by every
    ''' CleanFilePath call.
    ''' </summary>
    Private badPathChars As Char() = IO.Path.GetInvalidPathChars()
    Private badFileChars As Char() = IO.Path.GetInvalidFileNameChars()

    ''' <summary>
    ''' Splits at the last backslash or slash, whichever comes later. Invalid path characters are
    ''' stripped from the folder part and invalid file-name characters from the name part. For
    ''' example, "C:\a\b?.xls" becomes "C:\a\b.xls". With neither, the result is the cleaned
    ''' name alone.
    ''' </summary>
    Private Function CleanFilePath(ByVal inF As String) As String
        Dim I As Integer
        Dim fFolder As String
        Dim fName As String

        ' The folder part keeps its trailing separator, so Path.Combine joins it to the name
        ' without adding another.
        I = inF.LastIndexOfAny("\/".ToCharArray())
        If I >= 0 Then
            fFolder = inF.Substring(0, I + 1)
            fName = inF.Substring(I + 1)
        Else
            fFolder = ""
            fName = inF
        End If

        Return IO.Path.Combine(ReplaceAny(badPathChars, fFolder), ReplaceAny(badFileChars, fName))
    End Function
    ''' <summary>
    ''' Drops, rather than substitutes, every character of inStr found in C. For example, "b?.xls"
    ''' with "?" in C gives "b.xls", and an empty input gives "".
    ''' </summary>
    Private Function ReplaceAny(ByVal C As Char(), ByVal inStr As String) As String
        Dim Ch As Char
        Dim Results As String = ""
        For Each Ch In inStr.ToCharArray()
            If Not C.Contains(Ch) Then
                Results += Ch
            End If
        Next
        Return Results
    End Function


End Class
