Imports System.IO
Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' Tests of start-up: the install file, the ribbon buttons' enabled state under the trial, and the
''' hooked menu commands.
''' </summary>
Public Class StartTests
    ''' <summary>
    ''' The buttons that the trial disables; Help and About stay enabled in every case.
    ''' </summary>
    Private Shared ReadOnly FirstGroup() As String = {"Save and Backup Now", "Overview", "Compare", "Options"}

    <Fact>
    Public Sub Start_FromAFreshInstall_EnablesTheRibbonAndHooksTheMenus()
        Using H As New AddInHarness()
            ' A fresh install writes the registration file to the data folder.
            Assert.True(File.Exists(Path.Combine(AddInHarness.DataFolder, "ssard1.gba")))
            For Each Label As String In FirstGroup.Concat({"Help", "About"})
                Assert.True(H.Button(Label).Enabled, Label)
            Next
            Dim W As Excel.Workbook = H.App.Workbooks.Open(H.MakeBook("Start.xlsx", {"1"}, {"2"}))
            Dim S As Excel.Worksheet = W.Worksheets("Sheet1")
            S.Range("2:2").Select()
            ' Insert Cells from the Cell menu with row 2 selected is logged as an insert. The
            ' value moving from row 2 to row 3 shows that the insert itself still ran.
            CType(H.App.CommandBars("Cell").Controls("Insert C&ells..."), Microsoft.Office.Core.CommandBarButton).Execute()
            Assert.Equal("nInsertRange Sheet1!$2:$2", AddInHarness.Log(W).Last())
            Assert.Null(S.Cells(2, 1).Value)
            Assert.Equal(2.0, S.Cells(3, 1).Value)
        End Using
    End Sub

    ''' <summary>The trial holds up to and including the tenth day after the registration date.</summary>
    <Theory>
    <InlineData(10, True)>
    <InlineData(11, False)>
    Public Sub Start_AfterTheTrial_LeavesTheFirstGroupDisabled(ByVal DaysAgo As Integer, ByVal Enabled As Boolean)
        ' The first harness only performs the fresh install, so a registration exists before its
        ' date is set.
        Using H As New AddInHarness()
        End Using
        ' The date is moved DaysAgo days back; 10 days is still inside the trial and 11 is not.
        AddInHarness.SetRegistrationDate(DaysAgo)
        Using H As New AddInHarness(FreshInstall:=False)
            For Each Label As String In FirstGroup
                Assert.Equal(Enabled, H.Button(Label).Enabled)
            Next
            Assert.True(H.Button("Help").Enabled)
            Assert.True(H.Button("About").Enabled)
        End Using
    End Sub
End Class
