Partial Class SSARibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (Not container Is Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SSARibbon))
        Me.Tab1 = Me.Factory.CreateRibbonTab
        Me.SSATab = Me.Factory.CreateRibbonTab
        Me.Group1 = Me.Factory.CreateRibbonGroup
        Me.rbnSaveandBackupButton = Me.Factory.CreateRibbonButton
        Me.rbnOverview = Me.Factory.CreateRibbonButton
        Me.rbnCompareButton = Me.Factory.CreateRibbonButton
        Me.Group2 = Me.Factory.CreateRibbonGroup
        Me.rbnOptionsButton = Me.Factory.CreateRibbonButton
        Me.rbnHelpButton = Me.Factory.CreateRibbonButton
        Me.rbnAboutButton = Me.Factory.CreateRibbonButton
        Me.Tab1.SuspendLayout()
        Me.SSATab.SuspendLayout()
        Me.Group1.SuspendLayout()
        Me.Group2.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.Tab1.Label = "TabAddIns"
        Me.Tab1.Name = "Tab1"
        '
        'SSATab
        '
        Me.SSATab.Groups.Add(Me.Group1)
        Me.SSATab.Groups.Add(Me.Group2)
        Me.SSATab.KeyTip = "U"
        Me.SSATab.Label = "Auditor"
        Me.SSATab.Name = "SSATab"
        '
        'Group1
        '
        Me.Group1.Items.Add(Me.rbnSaveandBackupButton)
        Me.Group1.Items.Add(Me.rbnOverview)
        Me.Group1.Items.Add(Me.rbnCompareButton)
        Me.Group1.Label = "Auditor"
        Me.Group1.Name = "Group1"
        '
        'rbnSaveandBackupButton
        '
        Me.rbnSaveandBackupButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.rbnSaveandBackupButton.Image = CType(resources.GetObject("rbnSaveandBackupButton.Image"), System.Drawing.Image)
        Me.rbnSaveandBackupButton.KeyTip = "B"
        Me.rbnSaveandBackupButton.Label = "Save and Backup Now"
        Me.rbnSaveandBackupButton.Name = "rbnSaveandBackupButton"
        Me.rbnSaveandBackupButton.ScreenTip = "Save the current spreadsheet and create a backup"
        Me.rbnSaveandBackupButton.ShowImage = True
        '
        'rbnOverview
        '
        Me.rbnOverview.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.rbnOverview.Description = "Open Auditor Overview"
        Me.rbnOverview.Image = CType(resources.GetObject("rbnOverview.Image"), System.Drawing.Image)
        Me.rbnOverview.KeyTip = "V"
        Me.rbnOverview.Label = "Overview"
        Me.rbnOverview.Name = "rbnOverview"
        Me.rbnOverview.ScreenTip = "Open Overview for current Workbook"
        Me.rbnOverview.ShowImage = True
        '
        'rbnCompareButton
        '
        Me.rbnCompareButton.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.rbnCompareButton.Description = "Compare to previous version"
        Me.rbnCompareButton.Image = CType(resources.GetObject("rbnCompareButton.Image"), System.Drawing.Image)
        Me.rbnCompareButton.KeyTip = "C"
        Me.rbnCompareButton.Label = "Compare"
        Me.rbnCompareButton.Name = "rbnCompareButton"
        Me.rbnCompareButton.ScreenTip = "Compare Current Workbook to previous version"
        Me.rbnCompareButton.ShowImage = True
        '
        'Group2
        '
        Me.Group2.Items.Add(Me.rbnOptionsButton)
        Me.Group2.Items.Add(Me.rbnHelpButton)
        Me.Group2.Items.Add(Me.rbnAboutButton)
        Me.Group2.Label = "Options"
        Me.Group2.Name = "Group2"
        '
        'rbnOptionsButton
        '
        Me.rbnOptionsButton.Description = "Spreadsheet Auditor Options"
        Me.rbnOptionsButton.Image = CType(resources.GetObject("rbnOptionsButton.Image"), System.Drawing.Image)
        Me.rbnOptionsButton.KeyTip = "O"
        Me.rbnOptionsButton.Label = "Options"
        Me.rbnOptionsButton.Name = "rbnOptionsButton"
        Me.rbnOptionsButton.ScreenTip = "Set Options for Spreadsheet Auditor"
        Me.rbnOptionsButton.ShowImage = True
        '
        'rbnHelpButton
        '
        Me.rbnHelpButton.Image = CType(resources.GetObject("rbnHelpButton.Image"), System.Drawing.Image)
        Me.rbnHelpButton.Label = "Help"
        Me.rbnHelpButton.Name = "rbnHelpButton"
        Me.rbnHelpButton.ShowImage = True
        '
        'rbnAboutButton
        '
        Me.rbnAboutButton.Description = "About Spreadsheet Auditor"
        Me.rbnAboutButton.Image = CType(resources.GetObject("rbnAboutButton.Image"), System.Drawing.Image)
        Me.rbnAboutButton.KeyTip = "A"
        Me.rbnAboutButton.Label = "About"
        Me.rbnAboutButton.Name = "rbnAboutButton"
        Me.rbnAboutButton.ScreenTip = "About Spreadsheet Auditor"
        Me.rbnAboutButton.ShowImage = True
        '
        'SSARibbon
        '
        Me.Name = "SSARibbon"
        Me.RibbonType = "Microsoft.Excel.Workbook"
        Me.Tabs.Add(Me.Tab1)
        Me.Tabs.Add(Me.SSATab)
        Me.Tab1.ResumeLayout(False)
        Me.Tab1.PerformLayout()
        Me.SSATab.ResumeLayout(False)
        Me.SSATab.PerformLayout()
        Me.Group1.ResumeLayout(False)
        Me.Group1.PerformLayout()
        Me.Group2.ResumeLayout(False)
        Me.Group2.PerformLayout()

    End Sub

    Friend WithEvents Tab1 As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents SSATab As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents Group1 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents rbnSaveandBackupButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents rbnOverview As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents rbnCompareButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents rbnOptionsButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents rbnAboutButton As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group2 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents rbnHelpButton As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class

Partial Class ThisRibbonCollection

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property Ribbon1() As SSARibbon
        Get
            Return Me.GetRibbon(Of SSARibbon)()
        End Get
    End Property
End Class
