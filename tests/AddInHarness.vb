Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools

' The add-in keeps its data in one folder of the machine, so its tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the add-in as the host program does (AddInHost), from a fresh install unless told
''' otherwise, with a folder of its own for workbooks; answers the modal dialogs the add-in opens.
''' </summary>
Public Class AddInHarness
    Implements IDisposable

    Public Shared ReadOnly DataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Northwind Labs")
    Public ReadOnly Host As AddInHost
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ssa-" & Guid.NewGuid().ToString("N"))

    Public Sub New(Optional ByVal FreshInstall As Boolean = True)
        If FreshInstall AndAlso Directory.Exists(DataFolder) Then Directory.Delete(DataFolder, True)
        Directory.CreateDirectory(Folder)
        Host = New AddInHost(GetType(SpreadsheetAuditor.ThisAddIn))
    End Sub

    Public ReadOnly Property App As Excel.Application
        Get
            Return Host.Application
        End Get
    End Property

    Public ReadOnly Property AddIn As SpreadsheetAuditor.ThisAddIn
        Get
            Return Host.AddIn
        End Get
    End Property

    Public Function Button(ByVal Label As String) As Ribbon.RibbonButton
        Return (From rb In Host.Ribbons From t In rb.Tabs From g In t.Groups From b In g.Items.OfType(Of Ribbon.RibbonButton)() Where b.Label = Label Select b).Single()
    End Function

    ''' <summary>
    ''' Writes a workbook file (XML Spreadsheet 2003, as the stand-in keeps every workbook) with
    ''' the given rows of Sheet1; a text starting with "=" is an R1C1 formula.
    ''' </summary>
    Public Function MakeBook(ByVal Name As String, ByVal ParamArray Rows()() As String) As String
        Dim F As String = Path.Combine(Folder, Name)
        Dim X As New Text.StringBuilder("<?xml version=""1.0""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Sheet1""><Table>")
        For Each R As String() In Rows
            X.Append("<Row>")
            For Each C As String In R
                If C.StartsWith("=") Then
                    X.Append("<Cell ss:Formula=""" & C & """/>")
                Else
                    X.Append("<Cell><Data ss:Type=""" & If(IsNumeric(C), "Number", "String") & """>" & C & "</Data></Cell>")
                End If
            Next
            X.Append("</Row>")
        Next
        File.WriteAllText(F, X.Append("</Table></Worksheet></Workbook>").ToString())
        Return F
    End Function

    ''' <summary>Rewrites the registration date of the installed add-in to that many days ago.</summary>
    Public Shared Sub SetRegistrationDate(ByVal DaysAgo As Integer)
        Dim F As String = Path.Combine(DataFolder, "ssard1.gba")
        Dim Parts As New List(Of String)
        Using R As New BinaryReader(File.OpenRead(F))
            While R.BaseStream.Position < R.BaseStream.Length
                Parts.Add(R.ReadString())
            End While
        End Using
        Parts(2) = Format(Today.AddDays(-DaysAgo), "Short Date")
        Using Wr As New BinaryWriter(File.Create(F))
            Parts.ForEach(AddressOf Wr.Write)
        End Using
    End Sub

    ''' <summary>The log entries of the workbook as "Type Value" lines.</summary>
    Public Shared Function Log(ByVal W As Excel.Workbook) As List(Of String)
        Return SpreadsheetAuditor.LogFns.GetLog(W).Items.Select(Function(I) I.TypeString & " " & I.LogValue).ToList()
    End Function

    Private Shared ReadOnly Answers As New Queue(Of Action(Of Form))
    Private Shared ReadOnly Answered As New List(Of Form)
    Private Shared WithEvents Watcher As Timer

    ''' <summary>Queues the answer to the next modal dialog that opens.</summary>
    Public Shared Sub Answer(ByVal Handler As Action(Of Form))
        Answers.Enqueue(Handler)
        If Watcher Is Nothing Then Watcher = New Timer With {.Interval = 50}
        Watcher.Start()
    End Sub

    ''' <summary>Queues a click on the button with that text (without "&amp;") of the next modal dialog.</summary>
    Public Shared Sub AnswerWith(ByVal ButtonText As String)
        Answer(Sub(F) ClickButton(F, ButtonText))
    End Sub

    ''' <summary>Queues the answer to the next file dialog: types the path and confirms.</summary>
    Public Shared Sub AnswerFile(ByVal FileName As String)
        Answer(Sub(F)
                   AllControls(F).OfType(Of ComboBox)().First(Function(C) C.DropDownStyle = ComboBoxStyle.DropDown).Text = FileName
                   AllControls(F).OfType(Of Button)().First(Function(B) B.Text = "Save" OrElse B.Text = "Open").PerformClick()
               End Sub)
    End Sub

    Public Shared Sub ClickButton(ByVal F As Control, ByVal ButtonText As String)
        Dim B As Button = AllControls(F).OfType(Of Button)().First(Function(X) X.Text.Replace("&", "") = ButtonText)
        B.PerformClick()
    End Sub

    Public Shared Function AllControls(ByVal F As Control) As IEnumerable(Of Control)
        Return F.Controls.Cast(Of Control)().SelectMany(Function(C) {C}.Concat(AllControls(C)))
    End Function

    Private Shared Sub Watcher_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Watcher.Tick
        For Each F As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If F.Modal AndAlso F.Visible AndAlso Not Answered.Contains(F) AndAlso Answers.Count > 0 Then
                Answered.Add(F)
                Answers.Dequeue()(F)
            End If
        Next
        If Answers.Count = 0 Then Watcher.Stop()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answers.Clear()
        Host.Shutdown()
        For Each F As Form In Application.OpenForms.Cast(Of Form)().ToList()
            F.Close()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
