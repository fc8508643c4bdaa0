' Stand-in for Excel itself, the host program: it does Excel's part for the add-in. It makes the stand-in Excel, starts the add-in
' as the Office tools runtime does, runs a Windows Forms message loop and runs the commands read
' from standard input, one a line, on the UI thread, each after the previous one has returned.
Imports System.Globalization
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools

Module Program
    Private Loaded As AddInHost
    Private ReadOnly UI As New Control

    <STAThread>
    Sub Main()
        Dim handle As IntPtr = UI.Handle
        Try
            Loaded = New AddInHost(GetType(Global.SpreadsheetAuditor.ThisAddIn))
            Console.WriteLine("started: Excel " & Loaded.Application.Version & ", user " & Loaded.Application.UserName)
        Catch ex As Exception
            Console.WriteLine(Message(ex))
        End Try
        Dim reader As New Threading.Thread(AddressOf ReadCommands) With {.IsBackground = True}
        reader.Start()
        Application.Run()
        Environment.Exit(0)
    End Sub

    ''' <summary>Reads commands until "quit" or the end of input; Invoke waits until each has run.</summary>
    Private Sub ReadCommands()
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Dim command As String = line.Trim()
            If command <> "" Then UI.Invoke(New MethodInvoker(Sub() Console.WriteLine(Run(command))))
            line = Console.ReadLine()
        Loop
        UI.Invoke(New MethodInvoker(AddressOf Quit))
    End Sub

    Private Sub Quit()
        Try
            If Loaded IsNot Nothing Then Loaded.Shutdown()
        Catch ex As Exception
            Console.WriteLine(Message(ex))
        End Try
        Console.WriteLine("bye")
        Application.ExitThread()
    End Sub

    Private Function Message(ByVal ex As Exception) As String
        If TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
        Return "error: " & ex.Message
    End Function

    ''' <summary>Runs one command and gives its result (or the exception's message).</summary>
    Private Function Run(ByVal line As String) As String
        Try
            Dim sp As Integer = line.IndexOf(" "c)
            Dim cmd As String = If(sp < 0, line, line.Substring(0, sp)).ToLowerInvariant()
            Dim arg As String = If(sp < 0, "", line.Substring(sp + 1).Trim())
            Dim app As Excel.Application = Loaded.Application
            Dim wb As Excel.Workbook = app.ActiveWorkbook
            Select Case cmd
                Case "open"
                    Return "opened " & State(app.Workbooks.Open(arg))
                Case "new"
                    Return "new " & State(app.Workbooks.Add())
                Case "select"
                    Dim r As Excel.Range = Target(wb, arg)
                    r.Select()
                    Return "selected " & r.Address
                Case "set"
                    Dim cut As Integer = arg.IndexOf(" "c, arg.IndexOf("!"c) + 1)
                    Dim r As Excel.Range = Target(wb, If(cut < 0, arg, arg.Substring(0, cut)))
                    Dim text As String = If(cut < 0, "", arg.Substring(cut + 1))
                    Dim d As Double
                    r.Value = If(Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d), CObj(d), text)
                    Return "set " & r.Address
                Case "click"
                    For Each b As Ribbon.RibbonButton In Buttons()
                        If b.Label = arg Then
                            If Not b.Enabled Then Return "disabled: " & arg
                            b.PerformClick()
                            Return "clicked " & arg
                        End If
                    Next
                    Return "no button " & arg
                Case "menu"
                    Dim p() As String = arg.Split("/"c)
                    Dim c As Microsoft.Office.Core.CommandBarControl = app.CommandBars(p(0)).Controls(p(1))
                    For i As Integer = 2 To p.Length - 1
                        c = CType(c, Microsoft.Office.Core.CommandBarPopup).Controls(p(i))
                    Next
                    CType(c, Microsoft.Office.Core.CommandBarButton).Execute()
                    Return "clicked " & arg
                Case "save", "saveas"
                    ' UserSave is no member of Excel's Workbook; it acts out the user's Save
                    ' (False) or Save As (True) in Excel's window, events and file dialog
                    ' included.
                    wb.UserSave(cmd = "saveas")
                    Return State(wb)
                Case "close"
                    wb.Close()
                    Return If(app.Workbooks.Cast(Of Excel.Workbook)().Contains(wb), "still open: ", "closed: ") & wb.FullName
                Case "ribbon"
                    Return String.Join(Environment.NewLine, Buttons().Select(Function(b) b.Label & ": " & If(b.Enabled, "enabled", "disabled")))
                Case "show"
                    Return Show(wb)
                Case Else
                    Return "unknown command: " & cmd
            End Select
        Catch ex As Exception
            Return Message(ex)
        End Try
    End Function

    Private Function State(ByVal wb As Excel.Workbook) As String
        Return wb.FullName & If(wb.Saved, " (saved)", " (changed)") & If(wb.ReadOnly, " (read-only)", "")
    End Function

    ''' <summary>The range of "SHEET!RANGE" in the active workbook.</summary>
    Private Function Target(ByVal wb As Excel.Workbook, ByVal ref As String) As Excel.Range
        Dim bang As Integer = ref.LastIndexOf("!"c)
        Dim sheet As Excel.Worksheet = wb.Worksheets(ref.Substring(0, bang).Trim("'"c))
        Return sheet.Range(ref.Substring(bang + 1))
    End Function

    Private Function Buttons() As IEnumerable(Of Ribbon.RibbonButton)
        Return From rb In Loaded.Ribbons From t In rb.Tabs From g In t.Groups From b In g.Items.OfType(Of Ribbon.RibbonButton)() Select b
    End Function

    ''' <summary>Each sheet (hidden ones marked) with its non-empty cells and formulas.</summary>
    Private Function Show(ByVal wb As Excel.Workbook) As String
        Dim sb As New Text.StringBuilder(State(wb))
        For i As Integer = 1 To wb.Worksheets.Count
            Dim s As Excel.Worksheet = wb.Worksheets(i)
            sb.AppendLine().Append(s.Name)
            If s.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden Then sb.Append(" (very hidden)")
            If s.Visible = Excel.XlSheetVisibility.xlSheetHidden Then sb.Append(" (hidden)")
            ' Data is this Excel's own cell store, keyed by row shifted 16 bits left plus column,
            ' so ordering the keys walks rows top to bottom, then columns left to right (B3 is 3
            ' << 16 Or 2 = 196610); Excel's worksheet has no such member.
            For Each kv In s.Data.OrderBy(Function(x) x.Key)
                Dim v As Object = kv.Value.Value
                sb.AppendLine().Append("  ").Append(s.Cells(CInt(kv.Key >> 16), CInt(kv.Key And &HFFFF)).Address).Append(" = ")
                If TypeOf v Is Date Then
                    sb.Append(CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                ElseIf v IsNot Nothing Then
                    sb.Append(Convert.ToString(v, CultureInfo.InvariantCulture))
                End If
                If kv.Value.Formula IsNot Nothing Then sb.Append("  ").Append(kv.Value.Formula)
            Next
        Next
        Return sb.ToString()
    End Function
End Module
