' Each ribbon button's click handler forwards to one method on the running add-in, reached through
' Globals.ThisAddIn, so the ribbon keeps no state of its own and all behavior lives in the add-in.
Imports Microsoft.Office.Tools.Ribbon

Public Class SSARibbon

    Private Sub Ribbon1_Load(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The Handles clause binds this to the button's Click event; sender and e are ignored, so the
    ''' add-in call receives nothing about the click itself.
    ''' </summary>
    Private Sub rbnSaveandBackupButton_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs) Handles rbnSaveandBackupButton.Click
        Globals.ThisAddIn.SaveandBackupNow()
    End Sub

    Private Sub rbnOverview_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs) Handles rbnOverview.Click
        Globals.ThisAddIn.OpenOverview()
    End Sub

    ''' <summary>
    ''' No checks or error handling happen here, so any exception from OpenCompare propagates out of
    ''' this event handler.
    ''' </summary>
    Private Sub rbnCompareButton_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs) Handles rbnCompareButton.Click
        Globals.ThisAddIn.OpenCompare()
    End Sub

    Private Sub rbnOptionsButton_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs) Handles rbnOptionsButton.Click
        Globals.ThisAddIn.OpenOptionsDialog()
    End Sub

    Private Sub rbnAboutButton_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs) Handles rbnAboutButton.Click
        Globals.ThisAddIn.OpenAboutDialog()
    End Sub

    Private Sub rbnHelpButton_Click(ByVal sender As Object, ByVal e As RibbonControlEventArgs) Handles rbnHelpButton.Click
        Globals.ThisAddIn.OpenHelpFile()
    End Sub
End Class
