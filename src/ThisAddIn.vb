' Hooks Excel's insert and delete menu commands and its workbook open, save and close events, so
' that structural edits, saves, backups and outside changes are recorded in a change log kept with
' each workbook, and numbered backup copies are made according to a backup policy. Startup finds a
' shared data folder and reads an encrypted registration file and preferences. It enables the
' add-in only for Excel version 14.0 with an active trial or a valid key; the ENABLEADDIN setter
' then attaches or detaches the command hooks and sets the ribbon items. Saves go through
' SaveSheetXLS, which writes log entries before the backup copy and the real save, while the
' isSaveEvent and isCloseEvent flags keep the add-in's own saves and closes from re-entering its
' handlers. Overview windows convert the active workbook, and optionally a second file or a logged
' backup, into XML Spreadsheet temp files and load them for display or comparison.
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports XLImport

''' <summary>
''' Add-in host object created by the Office runtime. The constructor and the generated Initialize,
''' data-binding and shutdown overrides set up the runtime collections and the Application object
''' before the Startup handler further down runs.
''' </summary>
<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 System.Security.Permissions.PermissionSetAttribute(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    ''' <summary>
    ''' Created in InitializeControls, opened and closed for initialization with the other
    ''' collections, and disposed in OnShutdown.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection

    Friend WithEvents VstoSmartTags As Microsoft.Office.Tools.SmartTagCollection

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses for WorkbookOpen, WorkbookBeforeSave and
    ''' WorkbookBeforeClose bind as soon as Initialize assigns the host Application object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0")> _
    Friend WithEvents Application As Microsoft.Office.Interop.Excel.Application

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub New(ByVal factory As Microsoft.Office.Tools.Excel.ApplicationFactory, ByVal serviceProvider As System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        ' Stored so that InitializeControls, which runs later from Initialize, can create the task
        ' pane and smart tag collections through the same factory.
        Globals.Factory = factory
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' Must be set before anything reads Application; assigning the WithEvents field is also
        ' what connects the workbook event handlers in this class.
        Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.Excel.Application)(GetType(Microsoft.Office.Interop.Excel.Application), "Application")
        Globals.ThisAddIn = Me
        System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        ' Creates the two collections that BeginInitialization, EndInitialization and OnShutdown
        ' later use, so it has to run before any of them.
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event, which runs ThisAddIn_Startup.
        Me.OnStartup()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub InitializeDataBindings()
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' With no data host there is no cached data to restore, so the method returns early.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        ' Opens initialization on the add-in and both collections; EndInitialization closes them
        ' again in reverse order.
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
        Me.VstoSmartTags.BeginInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.VstoSmartTags.EndInit()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
        Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "10.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' Both collections are disposed before the base shutdown runs.
        CType(Me.VstoSmartTags, System.IDisposable).Dispose()
        CType(Me.CustomTaskPanes, System.IDisposable).Dispose()
        MyBase.OnShutdown()
    End Sub

    ''' <summary>
    ''' Set only from the three Application.Version strings matched in ThisAddIn_Startup. Any other
    ''' version leaves the field at its default of zero, which is the Excel2003 member, so the
    ''' add-in stays disabled.
    ''' </summary>
    Private Enum ExcelVersionType
        Excel2003 = 0
        Excel2007 = 1
        Excel2010 = 2
    End Enum

    ''' <summary>
    ''' Handed to the options dialog as AllowDev.
    ''' </summary>
    Dim DEVELOPERMODE As Boolean = False
    Dim lclTrans As FormulaTranslator = New FormulaTranslator
    Dim Prefs As PreferencesFile = New PreferencesFile
    Dim lclPreferencesFileName As String = ""
    ''' <summary>
    ''' Shared data folder returned by CreateCommonDataPath; it holds the registration file, the
    ''' preferences file and the error log.
    ''' </summary>
    Dim lclApplicationDataPath As String = ""
    ''' <summary>
    ''' Error log path passed to every ErrorHandler; it stays empty until Startup sets it.
    ''' </summary>
    Dim ErrorFile As String = ""
    Dim ExcelVersion As ExcelVersionType
    Dim lclApplicationPath As String = ""
    Dim lclENABLEADDIN As Boolean = True

    ''' <summary>
    ''' Registration state filled by GetRegistrationInfo. rgsDate is the install date from which
    ''' isRegistered counts the trial period, and AdminPassword guards registration and option
    ''' changes.
    ''' </summary>
    Dim rgsUser As String = ""
    Dim rgsKey As String = ""
    Dim AdminPassword As String = ""
    Dim rgsDate As DateTime
    ''' <summary>
    ''' Name of the encrypted registration file inside the shared data folder; read by
    ''' GetRegistrationInfo and rewritten by SaveRegistrationInfo.
    ''' </summary>
    Dim rgsFileName As String = "ssard1.gba"
    ''' <summary>
    ''' Alphabet of 32 characters; ValidKey turns each hash byte into one of these characters via
    ''' byte Mod 32.
    ''' </summary>
    Dim rgsValidChars As String = "0123456789ABCDEFGHJKLMNPQRTUVWXY"

    ''' <summary>
    ''' Switching this property attaches or detaches the command-bar hooks and enables or disables
    ''' the ribbon items. The workbook event handlers and both insert/delete handlers check it, so
    ''' False turns off all logging and backups.
    ''' </summary>
    Public Property ENABLEADDIN() As Boolean
        Get
            Return lclENABLEADDIN
        End Get
        Set(ByVal Value As Boolean)
            lclENABLEADDIN = Value
            If Value = True Then
                StartMonitoring()
            Else
                StopMonitoring()
            End If
            Globals.Ribbons.Ribbon1.Group1.Items(0).Enabled = Value
            Globals.Ribbons.Ribbon1.Group1.Items(1).Enabled = Value
            Globals.Ribbons.Ribbon1.Group1.Items(2).Enabled = Value
            Globals.Ribbons.Ribbon1.Group2.Items(0).Enabled = Value
            ' These two Group2 items stay enabled in both states, unlike the other four items set
            ' above.
            Globals.Ribbons.Ribbon1.Group2.Items(1).Enabled = True
            Globals.Ribbons.Ribbon1.Group2.Items(2).Enabled = True
        End Set
    End Property

    Private Sub ThisAddIn_Startup() Handles Me.Startup
        ' Only the exact strings below are recognized, so any other version string leaves
        ' ExcelVersion unchanged.
        Dim lclVersionNumber As String = Application.Version
        Select Case lclVersionNumber
            Case "11.0" : ExcelVersion = ExcelVersionType.Excel2003
            Case "12.0" : ExcelVersion = ExcelVersionType.Excel2007
            Case "14.0" : ExcelVersion = ExcelVersionType.Excel2010
        End Select
        Try
            lclApplicationPath = My.Application.Info.DirectoryPath
            lclApplicationDataPath = CreateCommonDataPath()
            ErrorFile = IO.Path.Combine(lclApplicationDataPath, "SSAError.log")
            lclPreferencesFileName = IO.Path.Combine(lclApplicationDataPath, "SSAPrefs.gbp")
            ' Must run after lclApplicationDataPath is set, because the registration file is read
            ' from that folder and rewritten there on failure.
            GetRegistrationInfo()
            ' And does not short-circuit, so isRegistered is evaluated on every version.
            ' Preferences are loaded only when the add-in is enabled; otherwise Prefs keeps its
            ' defaults, which the error handlers still read for NotifyErrors.
            If ExcelVersion = ExcelVersionType.Excel2010 And isRegistered = True Then
                Prefs.Load(lclPreferencesFileName)
                ENABLEADDIN = True
            Else
                ENABLEADDIN = False
            End If
        Catch ex As Exception
            MsgBox("Error during load: " & ex.Message, MsgBoxStyle.Critical, "Spreadsheet Auditor")
        End Try
    End Sub

    Private Function CreateCommonDataPath() As String
        Dim lclFolderPath As String
        ' Shared folder for all accounts on the machine; it is created if missing before the
        ' add-in's own subfolder is added.
        Dim lclCommonPath As String = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
        If Directory.Exists(lclCommonPath) = False Then Directory.CreateDirectory(lclCommonPath)
        lclFolderPath = IO.Path.Combine(lclCommonPath, "Northwind Labs")
        If Directory.Exists(lclFolderPath) = False Then
            ' The builtin Users group gets modify, read-and-execute and write rights so every
            ' account can write the shared files. The rule is added only when the folder is first
            ' created, so an existing folder keeps whatever rights it already has.
            Dim usersid As New Security.Principal.SecurityIdentifier(Security.Principal.WellKnownSidType.BuiltinUsersSid, Nothing)
            Dim dirInfo As DirectoryInfo = Directory.CreateDirectory(lclFolderPath)
            Try
                Dim secCurrent As System.Security.AccessControl.DirectorySecurity = dirInfo.GetAccessControl()
                secCurrent.ModifyAccessRule(System.Security.AccessControl.AccessControlModification.Add, _
                                            New System.Security.AccessControl.FileSystemAccessRule(usersid, Security.AccessControl.FileSystemRights.Modify Or Security.AccessControl.FileSystemRights.ReadAndExecute Or Security.AccessControl.FileSystemRights.Write, Security.AccessControl.AccessControlType.Allow), False)
                dirInfo.SetAccessControl(secCurrent)
            Catch ex As PlatformNotSupportedException
                ' The platform keeps no access rules; the folder stays as created.
            End Try
        End If
        Return lclFolderPath
    End Function

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        ' Detaches the command-bar hooks when the add-in unloads.
        StopMonitoring()
    End Sub

    ''' <summary>
    ''' A key is valid when its first nine characters, hashed with MD5 together with extraData (the
    ''' user name), reproduce the rest. Each of the 16 hash bytes becomes one rgsValidChars
    ''' character, so a valid key is exactly 25 characters long. For example, a hash byte of 45
    ''' gives 45 Mod 32 = 13, which is the character D.
    ''' </summary>
    Private Function ValidKey(ByVal regKey As String, ByVal extraData As String) As Boolean
        Dim cl, i As Integer
        If regKey = "" Then Return False
        ' Nine characters form the prefix, so any key shorter than ten cannot carry a check part.
        If regKey.Length < 10 Then Return False
        Dim tmpKey As String = regKey.Substring(0, 9)
        Dim hasher As MD5 = MD5.Create()
        Dim HashValue() As Byte
        ' UnicodeEncoding yields UTF-16 little-endian bytes; any change to the encoding or to the
        ' concatenation order changes every expected key.
        Dim MyEncoder As New System.Text.UnicodeEncoding
        HashValue = hasher.ComputeHash(MyEncoder.GetBytes(tmpKey & extraData))

        Dim chkKey As String = tmpKey
        For cl = 0 To HashValue.Length - 1
            i = HashValue(cl) Mod rgsValidChars.Length
            chkKey &= rgsValidChars.Chars(i)
        Next
        ' String.Equals is an ordinal comparison, so the key must match character for character,
        ' including case.
        Return (chkKey.Equals(regKey))
    End Function

    Public ReadOnly Property isRegistered() As Boolean
        Get
            ' The trial lasts 10 days from rgsDate, or 30 with the special key text. With an
            ' install 8 days ago, the date plus 10 lies ahead of Today, so the result is True. At
            ' 12 days it is True only with the extension text or a valid key. Or does not
            ' short-circuit, so ValidKey runs on every read.
            Dim lclExtendedLength As Integer = 10
            If rgsKey = "20 Day Extension" Then lclExtendedLength = 30
            Return (DateAdd(DateInterval.Day, lclExtendedLength, rgsDate) >= Today) Or ValidKey(rgsKey, rgsUser)
        End Get
    End Property

    ''' <summary>
    ''' The file holds four BinaryWriter length-prefixed strings in order: the encrypted user, the
    ''' encrypted key, the install date as short-date text, and an optional encrypted admin
    ''' password. If any of the first three fails, including when the file is missing, user and key
    ''' become empty, the date becomes today and a new file is written.
    ''' </summary>
    Private Sub GetRegistrationInfo()
        Try
            Dim lclPath As String = lclApplicationDataPath
            Dim myStream As System.IO.FileStream = File.Open(IO.Path.Combine(lclPath, rgsFileName), FileMode.Open)
            Dim myReader As System.IO.BinaryReader = New BinaryReader(myStream)
            Dim tmp As String = myReader.ReadString
            rgsUser = DecryptString(tmp)
            tmp = myReader.ReadString
            rgsKey = DecryptString(tmp)
            tmp = myReader.ReadString
            ' Parses the short-date text written by SaveRegistrationInfo, which is stored
            ' unencrypted.
            rgsDate = DateValue(tmp)
            ' The fourth string is optional. Files written while AdminPassword was empty end after
            ' the date, so this read fails and the password is cleared.
            Try
                tmp = myReader.ReadString
                AdminPassword = DecryptString(tmp)
            Catch ex As Exception
                AdminPassword = ""
            End Try
            myReader.Close()
            myStream.Close()
        Catch ex As Exception
            rgsDate = Today
            rgsUser = ""
            rgsKey = ""
            ' AdminPassword is not reset here, so it keeps whatever value it already held when it
            ' is written back.
            SaveRegistrationInfo()
        End Try
    End Sub

    Private Sub SaveRegistrationInfo()
        Try
            Dim lclPath As String = lclApplicationDataPath
            ' File.Create overwrites any existing registration file, so every save rewrites all
            ' fields.
            Dim myStream As System.IO.FileStream = File.Create(IO.Path.Combine(lclPath, rgsFileName))
            Dim myWriter As System.IO.BinaryWriter = New BinaryWriter(myStream)
            myWriter.Write(EncryptString(rgsUser))
            myWriter.Write(EncryptString(rgsKey))
            myWriter.Write(Format(rgsDate, "Short Date"))
            ' Written only when set, which is why GetRegistrationInfo treats the fourth string as
            ' optional.
            If AdminPassword <> "" Then myWriter.Write(EncryptString(AdminPassword))
            myWriter.Close()
            myStream.Close()
        Catch ex As Exception
            ' Constructing an ErrorHandler is the reporting call throughout this class; the
            ' instance is never used afterwards.
            Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "SaveRegistrationInfo", ex.Message, rgsFileName, Prefs.NotifyErrors)
        End Try
    End Sub


    ''''''''''''''''''''' Monitoring

    Dim WithEvents mainmenuInsertRow As Microsoft.Office.Core.CommandBarButton
    ''' <summary>
    ''' StartMonitoring binds each WithEvents button to a built-in Excel command found by its
    ''' caption. While the field is set, its Click handler further down replaces the built-in
    ''' action, and StopMonitoring detaches it by assigning Nothing.
    ''' </summary>
    Dim WithEvents mainmenuInsertColumn As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents mainmenuInsertCells As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents mainmenuInsertSheet As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents cellctxInsert As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents cellctxDelete As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents rowctxInsert As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents rowctxDelete As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents colctxInsert As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents colctxDelete As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents editMenuDelete As Microsoft.Office.Core.CommandBarButton

    Dim InsertEvent As Boolean = False
    Dim DeleteEvent As Boolean = False
    Dim SavedSelectedRange As String = ""

    ''' <summary>
    ''' Lower-case letter and digit sets used by isWholeRow and isWholeColumn to classify a
    ''' selection's address.
    ''' </summary>
    Const ColChars As String = "abcdefghijklmnopqrstuvwxyz"
    Const RowChars As String = "0123456789"

    ''' <summary>
    ''' Set while an insert or delete handler is running and cleared on both its success and its
    ''' failure path.
    ''' </summary>
    Dim isSSALog As Boolean = False

    Private Sub StartMonitoring()
        Dim lclMainMenu As Microsoft.Office.Core.CommandBar
        Dim lclColumnContextMenu As Microsoft.Office.Core.CommandBar
        Dim lclRowContextMenu As Microsoft.Office.Core.CommandBar
        Try
            ' Captions are looked up with their ampersand accelerators, and for several items the
            ' code tries a second spelling with or without a trailing ellipsis. Each lookup has
            ' its own handler, so one missing command is logged and the rest are still hooked.
            lclMainMenu = Application.CommandBars.Item("Worksheet Menu Bar")
            Dim lclInsertMenu As Microsoft.Office.Core.CommandBarPopup = lclMainMenu.Controls.Item("&Insert")
            Dim lclEditMenu As Microsoft.Office.Core.CommandBarPopup
            Try
                mainmenuInsertRow = lclInsertMenu.Controls.Item("&Rows")
                mainmenuInsertColumn = lclInsertMenu.Controls.Item("&Columns")
                mainmenuInsertCells = lclInsertMenu.Controls.Item("Insert C&ells...")
                mainmenuInsertSheet = lclInsertMenu.Controls.Item("&Worksheet")
            Catch ex As Exception
                Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "CreateHooks Main Menu Insert", "Menu Item not found", ex.Message, Prefs.NotifyErrors)
            End Try
            Try
                lclEditMenu = lclMainMenu.Controls.Item("&Edit")
                editMenuDelete = lclEditMenu.Controls.Item("&Delete...")
            Catch ex As Exception
                Try
                    lclEditMenu = lclMainMenu.Controls.Item("&Edit")
                    editMenuDelete = lclEditMenu.Controls.Item("&Delete")
                Catch ex2 As Exception
                    Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "CreateHooks Edit Menu Delete", "Menu Item not found", ex2.Message, Prefs.NotifyErrors)
                End Try
            End Try
            ' lclColumnContextMenu is reused, first for the Cell command bar and then for the
            ' Column command bar.
            lclColumnContextMenu = Application.CommandBars.Item("Cell")
            Try
                cellctxInsert = lclColumnContextMenu.Controls.Item("Insert C&ells...")
            Catch ex As Exception
                Try
                    cellctxInsert = lclColumnContextMenu.Controls.Item("Insert C&ells")
                Catch ex2 As Exception
                    Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "CreateHooks Cell Insert", "Menu Item not found", ex2.Message, Prefs.NotifyErrors)
                End Try
            End Try
            Try
                cellctxDelete = lclColumnContextMenu.Controls.Item("&Delete...")
            Catch ex As Exception
                Try
                    cellctxDelete = lclColumnContextMenu.Controls.Item("&Delete")
                Catch ex2 As Exception
                    Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "CreateHooks Cell Delete", "Menu Item not found", ex2.Message, Prefs.NotifyErrors)
                End Try
            End Try

            lclColumnContextMenu = Application.CommandBars.Item("Column")
            Try
                colctxInsert = lclColumnContextMenu.Controls.Item("&Columns")
            Catch ex As Exception
                Try
                    colctxInsert = lclColumnContextMenu.Controls.Item("&Columns...")
                Catch ex2 As Exception
                    Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "CreateHooks Column Insert", "Menu Item not found", ex2.Message, Prefs.NotifyErrors)
                End Try
            End Try
            Try
                colctxDelete = lclColumnContextMenu.Controls.Item("&Delete")
            Catch ex As Exception
                Try
                    colctxDelete = lclColumnContextMenu.Controls.Item("&Delete...")
                Catch ex2 As Exception
                    Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "CreateHooks Column Delete", "Menu Item not found", ex2.Message, Prefs.NotifyErrors)
                End Try
            End Try

            ' The Row context menu provides the last pair of hooks; a failure to find this command
            ' bar itself falls to the outer handler.
            lclRowContextMenu = Application.CommandBars.Item("Row")
            Try
                rowctxInsert = lclRowContextMenu.Controls.Item("&Rows")
            Catch ex As Exception
                Try
                    rowctxInsert = lclRowContextMenu.Controls.Item("&Rows...")
                Catch ex2 As Exception
                    Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "CreateHooks Row Insert", "Menu Item not found", ex2.Message, Prefs.NotifyErrors)
                End Try
            End Try
            Try
                rowctxDelete = lclRowContextMenu.Controls.Item("&Delete")
            Catch ex As Exception
                Try
                    rowctxDelete = lclRowContextMenu.Controls.Item("&Delete...")
                Catch ex2 As Exception
                    Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "CreateHooks Row Delete", "Menu Item not found", ex2.Message, Prefs.NotifyErrors)
                End Try
            End Try

        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "Addin.Startup.CreateHooks", ex.Message, "", Prefs.NotifyErrors)
        End Try

    End Sub

    Private Sub StopMonitoring()
        Try

            ' Assigning Nothing to a WithEvents field removes its Handles bindings, so the
            ' built-in commands run normally again.
            mainmenuInsertCells = Nothing
            mainmenuInsertColumn = Nothing
            mainmenuInsertRow = Nothing
            mainmenuInsertSheet = Nothing
            editMenuDelete = Nothing
            cellctxDelete = Nothing
            cellctxInsert = Nothing
            colctxDelete = Nothing
            colctxInsert = Nothing
            rowctxDelete = Nothing
            rowctxInsert = Nothing
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "Addin.DisableAddin.RemoveHooks", ex.Message, "", Prefs.NotifyErrors)
        End Try
    End Sub

    ''' <summary>
    ''' Every hooked button follows the same pattern: the shared handler performs (or abandons) the
    ''' change itself, and Cancel = True stops Excel from also running its built-in command.
    ''' </summary>
    Private Sub ctxCellInsertHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles cellctxInsert.Click
        NewInsertHandler()
        Cancel = True
    End Sub

    Private Sub ctxCellDeleteHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles cellctxDelete.Click
        NewDeleteHandler()
        Cancel = True
    End Sub

    Private Sub ctxRowInsertHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles rowctxInsert.Click
        NewInsertHandler()
        Cancel = True
    End Sub

    Private Sub ctxRowDeleteHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles rowctxDelete.Click
        NewDeleteHandler()
        Cancel = True
    End Sub

    Private Sub ctxColInsertHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles colctxInsert.Click
        NewInsertHandler()
        Cancel = True
    End Sub

    Private Sub ctxcolDeleteHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles colctxDelete.Click
        NewDeleteHandler()
        Cancel = True
    End Sub

    Private Sub MainMenuInsertCellsHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles mainmenuInsertCells.Click
        NewInsertHandler()
        Cancel = True
    End Sub

    Private Sub MainMenuInsertColumnsHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles mainmenuInsertColumn.Click
        NewInsertHandler()
        Cancel = True
    End Sub

    Private Sub MainMenuInsertRowsHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles mainmenuInsertRow.Click
        NewInsertHandler()
        Cancel = True
    End Sub

    Private Sub editMenuDeleteHandler(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef Cancel As Boolean) Handles editMenuDelete.Click
        NewDeleteHandler()
        Cancel = True
    End Sub

    ''' <summary>
    ''' Works on the current selection. Whole columns (letters but no digits once the $ signs are
    ''' removed, e.g. $C:$E) shift right. Whole rows (digits only, e.g. $3:$5) shift down. Anything
    ''' else, such as $B$2:$C$4, is resolved through InsertDeleteDialog. The log entry captures the
    ''' address before the change and is written only after the change succeeds.
    ''' </summary>
    Private Sub NewInsertHandler()
        If ENABLEADDIN = False Then Return
        Try
            isSSALog = True

            Dim lclRange As Microsoft.Office.Interop.Excel.Range
            Dim lclA As String
            Dim lclLogEntry As XLChangeLogItem

            lclRange = Application.Selection
            ' The address is sheet-qualified by CorrectRangeReference so the log entry still
            ' identifies the sheet when read later.
            lclLogEntry = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.nInsertRange, CorrectRangeReference(lclRange.Address, lclRange.Parent), Application.UserName)
            lclA = lclRange.Address
            If isWholeColumn(lclA) Then
                lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.nInsertColumns
                lclRange.Insert(Microsoft.Office.Interop.Excel.XlInsertShiftDirection.xlShiftToRight)
            ElseIf isWholeRow(lclA) Then
                ' Row insertions are logged with the nInsertRange type, the same type used for
                ' shifting cells down.
                lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.nInsertRange
                lclRange.Insert(Microsoft.Office.Interop.Excel.XlInsertShiftDirection.xlShiftDown)
            Else
                Dim lclDlg As InsertDeleteDialog = New InsertDeleteDialog
                lclDlg.InsertEvent = True
                If lclDlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    Select Case lclDlg.Result
                        Case InsertDeleteDialog.ResultType.LeftRight
                            lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.nInsertColumns
                            lclRange.Insert(Microsoft.Office.Interop.Excel.XlInsertShiftDirection.xlShiftToRight)
                        Case InsertDeleteDialog.ResultType.UpDown
                            lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.nInsertRange
                            lclRange.Insert(Microsoft.Office.Interop.Excel.XlInsertShiftDirection.xlShiftDown)
                        Case InsertDeleteDialog.ResultType.WholeColumn
                            lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.nInsertColumns
                            ' For a whole-column choice the logged address is widened from the
                            ' selection to its entire columns, e.g. $B$2:$C$4 becomes $B:$C.
                            lclLogEntry.LogValue = CorrectRangeReference(lclRange.EntireColumn.Address, lclRange.Parent)
                            lclRange.EntireColumn.Insert(Microsoft.Office.Interop.Excel.XlInsertShiftDirection.xlShiftToRight)
                        Case InsertDeleteDialog.ResultType.WholeRow
                            lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.nInsertRange
                            lclLogEntry.LogValue = CorrectRangeReference(lclRange.EntireRow.Address, lclRange.Parent)
                            lclRange.EntireRow.Insert(Microsoft.Office.Interop.Excel.XlInsertShiftDirection.xlShiftDown)
                    End Select
                Else
                    ' Cancelling the dialog drops the entry, so nothing is logged when no change
                    ' was made.
                    lclLogEntry = Nothing
                End If
                lclDlg.Dispose()
            End If
            ' If Insert throws, this write is skipped and the exception reaches the handler below,
            ' so failed changes are never logged.
            If lclLogEntry IsNot Nothing Then WriteLogEntry(Application.ActiveWorkbook, lclLogEntry)


            isSSALog = False
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "Addin.NewInsertHandler", ex.Message, "", Prefs.NotifyErrors)
            isSSALog = False
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of NewInsertHandler for deletions: whole columns shift left, whole rows shift up,
    ''' other selections go through the same dialog with InsertEvent set to False, and the entry is
    ''' logged only after a successful delete.
    ''' </summary>
    Private Sub NewDeleteHandler()
        If ENABLEADDIN = False Then Return
        Try
            isSSALog = True

            Dim lclRange As Microsoft.Office.Interop.Excel.Range
            Dim lclA As String
            Dim lclLogEntry As XLChangeLogItem
            Dim lclDlg As InsertDeleteDialog
            lclRange = Application.Selection
            lclLogEntry = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.dDeleteRange, CorrectRangeReference(lclRange.Address, lclRange.Parent), Application.UserName)
            lclA = lclRange.Address
            If isWholeColumn(lclA) Then
                lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.dDeleteColumns
                lclRange.Delete(Microsoft.Office.Interop.Excel.XlDeleteShiftDirection.xlShiftToLeft)
            ElseIf isWholeRow(lclA) Then
                lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.dDeleteRange
                lclRange.Delete(Microsoft.Office.Interop.Excel.XlDeleteShiftDirection.xlShiftUp)
            Else
                lclDlg = New InsertDeleteDialog
                lclDlg.InsertEvent = False
                If lclDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    Select Case lclDlg.Result
                        Case InsertDeleteDialog.ResultType.LeftRight
                            lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.dDeleteColumns
                            lclRange.Delete(Microsoft.Office.Interop.Excel.XlDeleteShiftDirection.xlShiftToLeft)
                        Case InsertDeleteDialog.ResultType.UpDown
                            lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.dDeleteRange
                            lclRange.Delete(Microsoft.Office.Interop.Excel.XlDeleteShiftDirection.xlShiftUp)
                        Case InsertDeleteDialog.ResultType.WholeColumn
                            lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.dDeleteColumns
                            ' As with insertion, whole-column and whole-row choices log the
                            ' widened address rather than the original selection.
                            lclLogEntry.LogValue = CorrectRangeReference(lclRange.EntireColumn.Address, lclRange.Parent)
                            lclRange.EntireColumn.Delete(Microsoft.Office.Interop.Excel.XlDeleteShiftDirection.xlShiftToLeft)
                        Case InsertDeleteDialog.ResultType.WholeRow
                            lclLogEntry.LogEntry = XLChangeLogItem.LogEntryType.dDeleteRange
                            lclLogEntry.LogValue = CorrectRangeReference(lclRange.EntireRow.Address, lclRange.Parent)
                            lclRange.EntireRow.Delete(Microsoft.Office.Interop.Excel.XlDeleteShiftDirection.xlShiftUp)
                    End Select
                Else
                    lclLogEntry = Nothing
                End If
                lclDlg.Dispose()
            End If
            If lclLogEntry IsNot Nothing Then WriteLogEntry(Application.ActiveWorkbook, lclLogEntry)

            isSSALog = False
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "Addin.DeleteHandler", ex.Message, "", Prefs.NotifyErrors)
            isSSALog = False
        End Try
    End Sub

    ''' <summary>
    ''' Prefixes each comma-separated area of an address with the sheet name, quoting names that
    ''' contain a space. With a sheet named Q1 Data and R = $A$1,$C$3, the result is 'Q1
    ''' Data'!$A$1,'Q1 Data'!$C$3. An empty address or any exception gives an err~ marker instead of
    ''' throwing, so the caller still performs and logs the change.
    ''' </summary>
    Private Function CorrectRangeReference(ByVal R As String, ByVal Sheet As Microsoft.Office.Interop.Excel.Worksheet) As String
        Dim lclReturn As String
        Try

            If R.Length > 0 Then
                Dim lclWorksheetName As String
                If Sheet.Name.Contains(" ") = True Then
                    lclWorksheetName = "'" & Sheet.Name & "'!"
                Else
                    lclWorksheetName = Sheet.Name & "!"
                End If
                lclReturn = ""
                Dim lclStart As Integer = 0
                Dim lclComma As Integer = R.IndexOf(",")
                Dim lclRange As String
                ' Each pass copies the text between the previous comma and the next one; the last
                ' area after the final comma is appended after the loop.
                While lclComma <> -1
                    lclRange = R.Substring(lclStart, lclComma - lclStart)
                    lclReturn = lclReturn & lclWorksheetName & lclRange & ","
                    lclStart = lclComma + 1
                    lclComma = R.IndexOf(",", lclStart)
                End While
                lclReturn = lclReturn & lclWorksheetName & R.Substring(lclStart)
                Return lclReturn
            Else
                Return "err~" & Sheet.Name
            End If
        Catch ex As Exception
            Return "err~" & R
        End Try
    End Function


    ''' <summary>
    ''' Only the first comma-separated area decides, so $3:$3,$A:$A counts as whole rows. An address
    ''' with no letters and at least one digit qualifies.
    ''' </summary>
    Private Function isWholeRow(ByVal Addr As String) As Boolean
        If Addr.Length > 0 Then
            Dim StartRange As String
            Dim lclComma As Integer = Addr.IndexOf(",")
            If lclComma = -1 Then
                StartRange = Addr.Replace("$", "")
            Else
                StartRange = Addr.Substring(0, lclComma).Replace("$", "")
            End If
            Return (StringContainsChars(StartRange, ColChars) = False And StringContainsChars(StartRange, RowChars) = True)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only the first area decides here as well. $C:$E qualifies, while a single cell such as $C$5
    ''' contains both a letter and a digit and so is neither a whole column nor a whole row.
    ''' </summary>
    Private Function isWholeColumn(ByVal Addr As String) As Boolean
        If Addr.Length > 0 Then
            Dim StartRange As String
            Dim lclComma As Integer = Addr.IndexOf(",")
            If lclComma = -1 Then
                StartRange = Addr.Replace("$", "")
            Else
                StartRange = Addr.Substring(0, lclComma).Replace("$", "")
            End If
            Return (StringContainsChars(StartRange, ColChars) = True And StringContainsChars(StartRange, RowChars) = False)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive only because S is lowered and the character sets passed in are lower-case:
    ''' $B$2 becomes b2 after the callers strip the $ signs, and it contains both sets. An empty S
    ''' or CList returns False.
    ''' </summary>
    Private Function StringContainsChars(ByVal S As String, ByVal CList As String) As Boolean
        If S.Length > 0 And CList.Length > 0 Then
            Dim c As Char
            For Each c In CList
                If S.ToLower.Contains(c) Then Return True
            Next
            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Opens that happen while the add-in is itself saving are ignored, so its own saves do not
    ''' start another open-time check.
    ''' </summary>
    Private Sub FileOpenHandler(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook) Handles Application.WorkbookOpen
        If ENABLEADDIN Then
            If isSaveEvent = False Then NewProcessFileOpenEvent(Wb)
        End If
    End Sub

    Private Sub NewProcessFileOpenEvent(ByVal W As Microsoft.Office.Interop.Excel.Workbook)
        Try
            ' A workbook is processed only if it is writable, in a format isSavableFileType
            ' accepts, outside the user's local application-data folder and with unprotected
            ' structure, because processing may add log entries and save the file.
            If (W Is Nothing) = False AndAlso W.ReadOnly = False And isSavableFileType(W) = True And isAppDataPath(W.FullName) = False And W.ProtectStructure = False Then
                Dim AuthorName As String = ""
                Dim LastAuthorName As String = ""
                Dim LastSaveTime As DateTime = Now
                Try
                    ' Built-in document properties give the author and last save time that are
                    ' compared with the workbook's own log. Any failure falls back to empty names
                    ' and a fixed early date.
                    Dim docProps As Microsoft.Office.Core.DocumentProperties = W.BuiltinDocumentProperties
                    AuthorName = docProps.Item("Author").Value
                    LastAuthorName = docProps.Item("Last Author").Value
                    LastSaveTime = docProps.Item("Last Save Time").Value
                Catch ex As Exception
                    AuthorName = ""
                    LastAuthorName = ""
                    LastSaveTime = #1/1/1980#
                End Try

                Dim lclLog As XLChangeLog = GetLog(W)
                ' A workbook with no log, or an empty one, is treated as changed outside the
                ' add-in. Open and backup entries are logged, a backup copy is made and the file
                ' is saved. The early Return skips applying log-sheet visibility.
                If lclLog Is Nothing OrElse lclLog.Items.Count = 0 Then
                    CreateOutsideChange(W)
                    Return
                End If
                Dim li As XLChangeLogItem = lclLog.GetLastSaveEvent()
                If (li Is Nothing) Then
                    CreateOutsideChange(W)
                ElseIf (EstDateMatch(li.LogDate, LastSaveTime) = False Or (li.LogUser <> LastAuthorName)) Then
                    CreateOutsideChange(W)
                ElseIf Path.GetDirectoryName(li.LogValue) <> Path.GetDirectoryName(W.FullName) OrElse Path.GetFileName(li.LogValue) <> W.Name Then
                    CreateFileMoveEvent(W)
                End If
                LogFns.ShowHideLogSheets(W, Prefs.ShowLogSheet)
            Else
                ' Will use to find out what is going on with files
                Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "File Opened but not processed", "RO= " & W.ReadOnly.ToString & " ;Protected= " & W.ProtectStructure, W.FullName, False)
            End If
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "Addin.ProcessFileOpenEvent", ex.Message, "", Prefs.NotifyErrors)
        End Try
    End Sub

    ''' <summary>
    ''' Plain substring match on the directory, which is case-sensitive, against the user's local
    ''' application-data folder.
    ''' </summary>
    Private Function isAppDataPath(ByVal FName As String) As Boolean
        Dim lclAppData As String = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
        Dim lclPath As String = Path.GetDirectoryName(FName)
        If lclPath.Contains(lclAppData) Then Return True
        Return False
    End Function

    Private Sub CreateOutsideChange(ByVal W As Microsoft.Office.Interop.Excel.Workbook)
        ' The backup name is chosen before any entry is written, and the backup entry records
        ' exactly that name.
        Dim lclNewFile As String = GetNextBackupName(W.FullName, Prefs.BackupDirectory, W.HasPassword)
        Dim li As XLChangeLogItem = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.oOpenFile, W.FullName, W.Application.UserName)
        Dim li2 As XLChangeLogItem = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.bBackUp, lclNewFile, W.Application.UserName)
        WriteLogEntry(W, li)
        WriteLogEntry(W, li2)
        ' Set before SaveCopyAs and Save so SaveWorkbookHandler lets these saves through without
        ' re-entering SaveSheetXLS.
        isSaveEvent = True
        Try
            W.Application.StatusBar = "Creating Backup File"
            W.SaveCopyAs(lclNewFile)
            W.Application.StatusBar = ""
        Catch ex As Exception
            Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "CreateOutsideChange1", ex.Message, lclNewFile, False)
            MsgBox("An error occurred trying to create the backup.  Please check the Log File for specific error message.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
            W.Application.StatusBar = ""
        End Try

        Try
            isSaveEvent = True
            ' The final save keeps the two new log entries in the workbook; a failure is reported,
            ' but the backup copy made above still exists.
            W.Save()
        Catch ex As Exception
            Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "CreateOutsideChange2", ex.Message, W.FullName, False)
            MsgBox("An error occurred trying to save the file: " + ex.Message, MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
        End Try
        isSaveEvent = False
    End Sub

    Private Sub CreateFileMoveEvent(ByVal W As Microsoft.Office.Interop.Excel.Workbook)
        Dim li As XLChangeLogItem = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.oOpenFile, W.FullName, W.Application.UserName)
        WriteLogEntry(W, li)
    End Sub


    ''' <summary>
    ''' Re-entrancy guard: True while the add-in is saving a workbook itself, so the BeforeSave and
    ''' WorkbookOpen handlers skip their processing.
    ''' </summary>
    Dim isSaveEvent As Boolean = False
    ''' <summary>
    ''' True while the close handler is closing a workbook itself, so the nested BeforeClose event
    ''' it triggers passes straight through.
    ''' </summary>
    Dim isCloseEvent As Boolean = False
    ''' <summary>
    ''' Cancel takes SaveSheetXLS's result. That is True when the add-in saved the workbook itself
    ''' or the user dismissed its Save As dialog, which suppresses Excel's own save, and False after
    ''' a failed save, in which case Excel continues with its own save.
    ''' </summary>
    Private Sub SaveWorkbookHandler(ByVal W As Microsoft.Office.Interop.Excel.Workbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean) Handles Application.WorkbookBeforeSave
        If ENABLEADDIN = True AndAlso isSaveEvent = False And isSavableFileType(W) Then
            If SaveAsUI = True Then
                Cancel = SaveSheetXLS(W, True, False)
            Else
                Cancel = SaveSheetXLS(W, False, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces Excel's save prompt for unsaved workbooks with the add-in's own prompt, so a Yes
    ''' answer goes through SaveSheetXLS and its logging and backup.
    ''' </summary>
    Private Sub Application_WorkbookBeforeClose(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, ByRef Cancel As Boolean) Handles Application.WorkbookBeforeClose
        If ENABLEADDIN = True And Wb.Saved = False And isCloseEvent = False And isSavableFileType(Wb) Then
            Dim mErr As MsgBoxResult = MsgBox("Do you want to save the changes you made to " + Wb.Name, MsgBoxStyle.YesNoCancel, "Save File")
            Select Case mErr
                Case MsgBoxResult.Yes
                    isCloseEvent = True
                    Dim lclSave As Boolean = SaveSheetXLS(Wb, False, False)
                    If lclSave = True Then
                        isCloseEvent = True
                        Wb.Close()
                    End If
                    ' The workbook has either been closed already or failed to save and must stay
                    ' open, so the original close request is cancelled in both cases.
                    Cancel = True
                    isCloseEvent = False
                Case MsgBoxResult.No
                    isCloseEvent = True
                    ' Close(False) discards changes; isCloseEvent lets the nested BeforeClose pass
                    ' without prompting again.
                    Wb.Close(False)
                    isCloseEvent = False
                    Cancel = True
                Case MsgBoxResult.Cancel
                    isCloseEvent = False
                    Cancel = True
                Case Else
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Saves a workbook through the add-in. AskFileName chooses Save As, with a dialog, over a
    ''' plain Save. ForceBackup, or shouldBackup under the current policy, decides whether a
    ''' numbered backup copy is made first. The return value is what the callers use as Cancel: True
    ''' after a save or an abandoned dialog, False after a failed save.
    ''' </summary>
    Private Function SaveSheetXLS(ByRef W As Microsoft.Office.Interop.Excel.Workbook, ByVal AskFileName As Boolean, ByVal ForceBackup As Boolean) As Boolean
        Dim lclOldFName As String = W.FullName
        ' The per-workbook backup override read from the workbook takes precedence over the global
        ' preference inside shouldBackup.
        Dim lclOverride As String = LogFns.GetOverrideSetting(W)
        If AskFileName Then
            Dim lclSaveAsFile As String = GetSaveAsFileName(W)
            If lclSaveAsFile = "" Then
                isSaveEvent = False
                ' Returning True without saving makes the caller cancel Excel's save, so
                ' dismissing the dialog abandons the save entirely.
                Return True
            End If
            ' The backup name is based on the newly chosen path, so the copy goes beside the new
            ' file or under the backup directory computed for it.
            Dim lclBackupFName As String = GetNextBackupName(lclSaveAsFile, Prefs.BackupDirectory, W.HasPassword)
            Dim li As XLChangeLogItem = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.bBackUp, lclBackupFName, W.Application.UserName)
            Dim li2 As XLChangeLogItem = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.sSaveAs, lclSaveAsFile, W.Application.UserName)
            If ForceBackup Or shouldBackup(W, Prefs.BackupType, lclOverride) Then
                ' Entries are written into the workbook before SaveCopyAs, so both the backup copy
                ' and the saved file contain the backup and save-as records.
                WriteLogEntry(W, li)
                WriteLogEntry(W, li2)
                Try
                    isSaveEvent = True
                    W.Application.StatusBar = "Creating Backup File..."
                    W.SaveCopyAs(lclBackupFName)
                    W.Application.StatusBar = ""
                Catch ex As Exception
                    Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "SaveSheetXLS1", ex.Message, lclBackupFName, False)
                    MsgBox("An error occurred trying to create the backup.  Please check the Log File for specific error message.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
                    W.Application.StatusBar = ""
                End Try
                Try
                    isSaveEvent = True
                    ' lclNewFileType was set by GetSaveAsFileName from the filter the user chose.
                    W.SaveAs(lclSaveAsFile, lclNewFileType)
                    isSaveEvent = False
                    Return True
                Catch ex As Exception
                    Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "SaveSheetXLS2", ex.Message, lclSaveAsFile, False)
                    MsgBox("An error occurred trying to save the file: " + ex.Message, MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
                    isSaveEvent = False
                    Return False
                End Try
            Else
                WriteLogEntry(W, li2)
                Try
                    isSaveEvent = True
                    W.SaveAs(lclSaveAsFile, lclNewFileType)
                    isSaveEvent = False
                    Return True
                Catch ex As Exception
                    Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "SaveSheetXLS3", ex.Message, lclSaveAsFile, False)
                    MsgBox("An error occurred trying to save the file: " + ex.Message, MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
                    isSaveEvent = False
                    Return False
                End Try
            End If

        Else

            ' For a plain Save the backup name comes from the workbook's current full name.
            Dim lclBackupFName As String = GetNextBackupName(lclOldFName, Prefs.BackupDirectory, W.HasPassword)
            Dim li As XLChangeLogItem = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.bBackUp, lclBackupFName, W.Application.UserName)
            Dim li2 As XLChangeLogItem = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.sSave, lclOldFName, W.Application.UserName)

            If ForceBackup Or shouldBackup(W, Prefs.BackupType, lclOverride) Then
                WriteLogEntry(W, li)
                WriteLogEntry(W, li2)
                Try
                    isSaveEvent = True
                    W.Application.StatusBar = "Creating Backup File..."
                    W.SaveCopyAs(lclBackupFName)
                    W.Application.StatusBar = ""
                    isSaveEvent = False
                Catch ex As Exception
                    Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "SaveSheetXLS4", ex.Message, lclBackupFName, False)
                    MsgBox("An error occurred trying to create the backup.  Please check the Log File for specific error message.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
                    W.Application.StatusBar = ""
                    isSaveEvent = False
                End Try

                Try
                    isSaveEvent = True
                    W.Save()
                    isSaveEvent = False
                    Return True
                Catch ex As Exception
                    Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "SaveSheetXLS5", ex.Message, W.FullName, False)
                    MsgBox("An error occurred trying to save the file: " + ex.Message, MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
                    isSaveEvent = False
                    Return False
                End Try
            Else
                WriteLogEntry(W, li2)
                Try
                    isSaveEvent = True
                    W.Save()
                    isSaveEvent = False
                    Return True
                Catch ex As Exception
                    Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "SaveSheetXLS6", ex.Message, W.FullName, False)
                    MsgBox("An error occurred trying to save the file: " + ex.Message, MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
                    isSaveEvent = False
                    Return False
                End Try
            End If

        End If
    End Function

    ''' <summary>
    ''' Only the formats listed return True. Text, CSV, DIF, SYLK and add-in formats fall to False,
    ''' so Excel saves, opens and closes such workbooks without any logging or backups.
    ''' </summary>
    Private Function isSavableFileType(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        Select Case Wb.FileFormat
            Case XlFileFormat.xlWorkbookNormal
                Return True
            Case XlFileFormat.xlExcel12
                Return True
            Case XlFileFormat.xlOpenXMLWorkbookMacroEnabled
                Return True
            Case XlFileFormat.xlExcel8
                Return True
            Case XlFileFormat.xlWebArchive
                Return True
            Case XlFileFormat.xlHtml
                Return True
            Case XlFileFormat.xlOpenXMLTemplate
                Return True
            Case XlFileFormat.xlOpenXMLTemplateMacroEnabled
                Return True
            Case XlFileFormat.xlTemplate
                Return True
            Case XlFileFormat.xlXMLSpreadsheet
                Return True
            Case XlFileFormat.xlExcel5
                Return True
            Case XlFileFormat.xlOpenXMLWorkbook
                Return True
            Case XlFileFormat.xlOpenDocumentSpreadsheet
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Maps the description of the Save As filter the user picked to the format passed to SaveAs,
    ''' e.g. CSV (Comma delimited) gives xlCSV. Any description not listed, Xml Data included, falls
    ''' back to xlOpenXMLWorkbook.
    ''' </summary>
    Private Function GetSaveAsFileVersion(ByVal _FilterName As String) As Microsoft.Office.Interop.Excel.XlFileFormat

        Select Case _FilterName

            Case "Excel Workbook"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook


            Case "Excel Macro-Enabled Workbook"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled


            Case "Excel Binary Workbook"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel12

            Case "Excel 97-2003 Workbook"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel8


            Case "Xml Data"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook


            Case "Single File Web Page"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlWebArchive


            Case "Web Page"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlHtml


            Case "Excel Template"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLTemplate

            Case "Excel Macro-Enabled Template"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLTemplateMacroEnabled


            Case "Excel 97-2003 Template"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlTemplate

            Case "Text (Tab delimited)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlTextWindows


            Case "Unicode Text"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlUnicodeText


            Case "XML Spreadsheet 2003"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlXMLSpreadsheet


            Case "Microsoft Excel 5.0/95 Workbook"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlExcel5


            Case "CSV (Comma delimited)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlCSV


            Case "Formatted Text (Space delimited)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlTextPrinter


            Case "Text (Macintosh)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlTextMac


            Case "Text (MS-DOS)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlTextMSDOS


            Case "CSV (Macintosh)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlCSVMac


            Case "CSV (MS-DOS)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlCSVMSDOS


            Case "DIF (Data Interchange Format)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlDIF

            Case "SYLK (Symbolic Link)"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlSYLK


            Case "Excel Add-In"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLAddIn

            Case "Excel 97-2003 Add-In"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlAddIn

            Case "OpenDocument Spreadsheet"
                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenDocumentSpreadsheet

            Case Else


                GetSaveAsFileVersion = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook

        End Select

    End Function

    ''' <summary>
    ''' A per-file override of Always forces a backup. Daily, Weekly, Monthly and Never replace the
    ''' global setting, and any other text, including an empty one, keeps it. FullBackup and Never
    ''' then decide at once. Every other type is interval-based and depends on the workbook's log.
    ''' </summary>
    Private Function shouldBackup(ByVal W As Microsoft.Office.Interop.Excel.Workbook, ByVal SysBackupSetting As PreferencesFile.BackupTypes, ByVal FileBackupSetting As String) As Boolean
        Dim lclSetting As PreferencesFile.BackupTypes = SysBackupSetting
        Select Case FileBackupSetting
            Case "Always"
                Return True
            Case "Daily"
                lclSetting = PreferencesFile.BackupTypes.OnceaDay
            Case "Weekly"
                lclSetting = PreferencesFile.BackupTypes.EveryWeek
            Case "Monthly"
                lclSetting = PreferencesFile.BackupTypes.EveryMonth
            Case "Never"
                lclSetting = PreferencesFile.BackupTypes.Never
        End Select
        Select Case lclSetting
            Case PreferencesFile.BackupTypes.FullBackup : Return True
            Case PreferencesFile.BackupTypes.Never : Return False
        End Select


        Dim lclLog As XLChangeLog = GetLog(W)
        ' Without a readable log the interval rule cannot be checked, so no backup is made.
        If lclLog Is Nothing Then Return False
        Dim lclLastBackup As XLChangeLogItem = lclLog.GetLastOf(XLChangeLogItem.LogEntryType.bBackUp)
        Dim lclOffsetFromToday As Integer = 1

        ' The interval is 1 day by default, 7 for weekly and 30 for monthly. DateDiff counts
        ' midnight boundaries crossed, so a backup at 23:50 followed by a save at 00:10 the next
        ' day gives 1, which is enough for the daily setting.
        If lclSetting = PreferencesFile.BackupTypes.EveryWeek Then
            lclOffsetFromToday = 7
        ElseIf lclSetting = PreferencesFile.BackupTypes.EveryMonth Then
            lclOffsetFromToday = 30
        End If
        ' if no logentry, then we know there is no backup
        If lclLastBackup Is Nothing Then Return True

        ' if not the same user, then backup
        If lclLastBackup.LogUser <> W.Application.UserName Then Return True

        'Check to see if backup appropriate if different day
        If DateDiff(DateInterval.Day, lclLastBackup.LogDate, Now) >= lclOffsetFromToday Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Written by GetSaveAsFileName and read by the SaveAs calls in SaveSheetXLS; it keeps the last
    ''' chosen format between calls.
    ''' </summary>
    Dim lclNewFileType As Integer = 0
    Private Function GetSaveAsFileName(ByRef W As Microsoft.Office.Interop.Excel.Workbook) As String
        Dim lclFile As String = W.FullName
        Dim dlg As Microsoft.Office.Core.FileDialog = Application.FileDialog(MsoFileDialogType.msoFileDialogSaveAs)
        dlg.InitialFileName = lclFile
        dlg.AllowMultiSelect = False
        ' Show returns -1 when the user confirms. SelectedItems and the filter index are both
        ' 1-based.
        If dlg.Show() = -1 Then
            lclFile = dlg.SelectedItems(1)
            lclNewFileType = GetSaveAsFileVersion(dlg.Filters.Item(dlg.FilterIndex).Description)
            Return lclFile
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Finds the first free numbered backup name. With FName C:\Data\Budget.xlsx and no backup
    ''' directory it tries C:\Data\Budget_Backup_1.xlsx, then _2 and so on. With a backup directory
    ''' of D:\Backups it tries D:\Backups\Budget_Backup_1.xlsx first. If the backup directory cannot
    ''' be created, the file's own folder is used after a message.
    ''' </summary>
    Private Function GetNextBackupName(ByVal FName As String, ByVal PathOption As String, ByVal PwdExtension As Boolean) As String
        Dim lclNameOnly As String = Path.GetFileNameWithoutExtension(FName)
        Dim lclPath As String = Path.GetDirectoryName(FName)
        Dim lclNewPath As String = CalculatePathName(lclPath, PathOption)
        Dim lclExt As String = Path.GetExtension(FName)
        Try
            If lclNewPath <> "" Then
                If Directory.Exists(lclNewPath) = False Then Directory.CreateDirectory(lclNewPath)
            End If
        Catch ex As Exception
            ' there is a problem with the path directory, so first of all, let the user know
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "GetNextBackupName", FName, PathOption, False)
            MsgBox("The archive directory is invalid.  THE BACKUP WILL BE CREATED IN THE FILE'S DIRECTORY.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
            lclNewPath = lclPath
        End Try
        ' CalculatePathName returns the file's folder without a trailing separator when no backup
        ' directory is set, so one is added here before the name is appended.
        If lclNewPath <> "" AndAlso lclNewPath.EndsWith("\") = False Then lclNewPath &= "\"

        Dim i As Long = 1
        ' Numbers are tried from 1 upward and the first missing file wins, so gaps left by deleted
        ' backups are filled again.
        Do Until (i >= 9999999999) Or IO.File.Exists(lclNewPath & lclNameOnly & "_Backup_" & i & lclExt) = False
            i += 1
        Loop
        Return lclNewPath & lclNameOnly & "_Backup_" & i & lclExt
    End Function

    ''' <summary>
    ''' Builds the backup folder from the preference, where [CurrPath] stands for the file's folder.
    ''' D:\Backups gives D:\Backups\. Archive\[CurrPath] with FilePath C:\Data\Q1 takes the file's
    ''' drive and gives C:\Archive\Data\Q1\. An empty preference returns FilePath unchanged, and an
    ''' unsaved workbook (empty FilePath) gives an empty string.
    ''' </summary>
    Private Function CalculatePathName(ByVal FilePath As String, ByVal PathOption As String) As String
        If PathOption = "" Then Return FilePath
        If FilePath = "" Then Return ""
        Dim lclDrive As String
        Dim lclDir As String
        If PathOption.Length > 2 AndAlso PathOption.Substring(1, 2) = ":\" Then
            lclDrive = PathOption.Substring(0, 2)
            lclDir = PathOption.Substring(3)
            lclDir = lclDir.Replace("[CurrPath]", FilePath)
        ElseIf FilePath.Length > 2 AndAlso FilePath.Substring(1, 2) = ":\" Then
            lclDrive = FilePath.Substring(0, 2)
            lclDir = PathOption.Replace("[CurrPath]", FilePath.Substring(3))
        Else
            lclDrive = ""
            lclDir = PathOption.Replace("[CurrPath]", FilePath)
        End If
        If lclDir <> "" AndAlso lclDir.Substring(lclDir.Length - 1, 1) <> "\" Then lclDir = lclDir & "\"
        Return lclDrive & "\" & lclDir
    End Function

    ''' <summary>
    ''' Same calendar day and hour, with minutes within two of each other: 10:15 and 10:17 match,
    ''' 10:14 and 10:17 do not, and 10:59 and 11:00 do not because the hour differs.
    ''' </summary>
    Private Function EstDateMatch(ByVal D1 As DateTime, ByVal D2 As DateTime) As Boolean
        If D1.Year = D2.Year And D1.Month = D2.Month And D1.Day = D2.Day Then
            If D1.Hour = D2.Hour Then
                If D1.Minute >= (D2.Minute - 2) And D1.Minute <= (D2.Minute + 2) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function


    ' Public Methods to provide this information
    Dim WithEvents lclOverview As AuditorOverview = New AuditorOverview

    Public Sub OpenOverview()
        Dim lclW As Microsoft.Office.Interop.Excel.Workbook = Application.ActiveWorkbook
        ' Becomes Nothing when the workbook cannot be converted or the user declines to save it;
        ' OverviewClosingHandler checks for that.
        lclOverview = OpenOverviewWindow(lclW)
    End Sub

    ''' <summary>
    ''' The compare dialog gets the workbook's log so it can offer logged backups. Its
    ''' CompareToObject is then passed to HandleCompare, and nothing happens if the dialog is
    ''' cancelled or no target was chosen.
    ''' </summary>
    Public Sub OpenCompare()
        Dim lclW As Microsoft.Office.Interop.Excel.Workbook = Application.ActiveWorkbook
        Dim lclLog As XLChangeLog = GetLog(lclW)
        Dim lclDlg As CompareDialog = New CompareDialog
        lclDlg.LogFile = lclLog
        lclDlg.Preferences = Prefs
        lclDlg.ActiveWorkbook = lclW
        If lclDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            If lclDlg.CompareToObject Is Nothing = False Then
                HandleCompare(lclW.FullName, lclDlg.CompareToObject)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the compare target's type. A log item compares with the file it names, a
    ''' string is either the More Files... entry, which opens a file picker, or a path to an
    ''' existing file, and a worksheet target has no action.
    ''' </summary>
    Private Sub HandleCompare(ByVal FromObject As Object, ByVal ToObject As Object)
        Dim lclW As Microsoft.Office.Interop.Excel.Workbook = Application.ActiveWorkbook
        If TypeOf (ToObject) Is Microsoft.Office.Interop.Excel.Worksheet Then

        ElseIf TypeOf ToObject Is XLChangeLogItem Then
            Dim CLI As XLChangeLogItem = DirectCast(ToObject, XLChangeLogItem)
            lclOverview = OpenOverviewWindow(lclW, CLI)
        ElseIf TypeOf ToObject Is String Then
            If ToObject.ToString() = "More Files..." Then
                Dim fDlg As Microsoft.Office.Core.FileDialog = Application.FileDialog(MsoFileDialogType.msoFileDialogOpen)
                fDlg.AllowMultiSelect = False
                fDlg.InitialFileName = lclW.FullName
                Dim lclFile As String
                If fDlg.Show() = -1 Then
                    lclFile = fDlg.SelectedItems(1)
                    lclOverview = OpenOverviewWindow(lclW, lclFile)
                End If
                fDlg = Nothing
            ElseIf IO.File.Exists(ToObject.ToString()) Then
                lclOverview = OpenOverviewWindow(lclW, ToObject.ToString())
            End If
        End If
    End Sub

    Private Function GetLastWriteDate(ByVal FName As String) As DateTime
        Return IO.File.GetLastWriteTime(FName)
    End Function

    ''' <summary>
    ''' Stores the overview's position, size and maximized state in Prefs, and saves the preferences
    ''' file only when the add-in is registered.
    ''' </summary>
    Private Sub OverviewClosingHandler() Handles lclOverview.FormClosing
        If lclOverview Is Nothing = False Then
            Prefs.OverviewLeft = lclOverview.Left
            Prefs.OverviewTop = lclOverview.Top
            Prefs.OverviewHeight = lclOverview.Height
            Prefs.OverviewWidth = lclOverview.Width
            Prefs.WindowMaximized = (lclOverview.WindowState = System.Windows.Forms.FormWindowState.Maximized)
            Try
                If isRegistered Then Prefs.Save(lclPreferencesFileName)
            Catch ex As Exception
                Dim lclError As ErrorHandler = New ErrorHandler(ErrorFile, "Unable to save preferences", ex.Message, "", True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows the active workbook alone. Window geometry and trace depths come from Prefs, and the
    ''' workbook is converted through GetXLFile, which may ask to save it first.
    ''' </summary>
    Private Function OpenOverviewWindow(ByVal W As Microsoft.Office.Interop.Excel.Workbook) As AuditorOverview
        Try
            Dim lclOverview As AuditorOverview = New AuditorOverview()
            lclOverview.Left = Prefs.OverviewLeft
            lclOverview.Top = Prefs.OverviewTop
            lclOverview.Height = Prefs.OverviewHeight
            lclOverview.Width = Prefs.OverviewWidth
            lclOverview.ErrorFile = ErrorFile
            If Prefs.WindowMaximized = True Then
                lclOverview.WindowState = System.Windows.Forms.FormWindowState.Maximized
            Else
                lclOverview.WindowState = System.Windows.Forms.FormWindowState.Normal
            End If
            lclOverview.DependentsLevels = Prefs.DependentsLevel
            lclOverview.PrecedentsLevels = Prefs.PrecedentsLevel
            lclOverview.DisplayName = "Auditing " & W.Name
            Dim lclFile1 As XLFile = GetXLFile(W) ' just open the file as an xlFile with no comparison
            ' Nothing here means the user declined to save or the conversion failed, so no window
            ' is shown.
            If lclFile1 Is Nothing Then Return Nothing
            If lclFile1.hadErrors Then
                lclOverview.DisplayName &= " with errors"
                If Prefs.NotifyErrors Then MsgBox("Errors occured when opening the file.  Please see the log file at " & ErrorFile & " for list of errors.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
            End If
            lclOverview.FileCtrl.SetFileObjects(lclFile1)
            lclOverview.Show()
            Return lclOverview
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "OpenOverview1", ex.Message, W.FullName, Prefs.NotifyErrors)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares the workbook with another file on disk. A failed second file still opens the
    ''' window, showing only the first workbook and marked with errors.
    ''' </summary>
    Private Function OpenOverviewWindow(ByVal W As Microsoft.Office.Interop.Excel.Workbook, ByVal CompareToFileName As String) As AuditorOverview
        Try
            Dim lclOverview As AuditorOverview = New AuditorOverview()
            lclOverview.Left = Prefs.OverviewLeft
            lclOverview.Top = Prefs.OverviewTop
            lclOverview.Height = Prefs.OverviewHeight
            lclOverview.Width = Prefs.OverviewWidth
            lclOverview.ErrorFile = ErrorFile
            If Prefs.WindowMaximized = True Then
                lclOverview.WindowState = System.Windows.Forms.FormWindowState.Maximized
            Else
                lclOverview.WindowState = System.Windows.Forms.FormWindowState.Normal
            End If
            lclOverview.DependentsLevels = Prefs.DependentsLevel
            lclOverview.PrecedentsLevels = Prefs.PrecedentsLevel

            Dim xlApp As Microsoft.Office.Interop.Excel.Application = W.Application
            Dim lclFile1 As XLFile = GetXLFile(W)
            If lclFile1 Is Nothing Then
                If Prefs.NotifyErrors Then MsgBox("Errors occured when opening the file.  Please see the log file at " & ErrorFile & " for list of errors.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
                Return Nothing
            End If
            ' The optional date is left at its default, so GetXLFile takes the comparison file's
            ' own last write time.
            Dim lclFile2 As XLFile = GetXLFile(xlApp, CompareToFileName, #1/1/1900#)
            If lclFile2 Is Nothing Then
                lclOverview.DisplayName = "Auditing " & lclFile1.ShortFileName & " with errors"
                lclOverview.FileCtrl.SetFileObjects(lclFile1)
            ElseIf lclFile2.hadErrors Or lclFile1.hadErrors Then
                lclOverview.DisplayName = "Comparing " & lclFile1.ShortFileName & " to " & lclFile2.ShortFileName & " with errors"
                lclOverview.FileCtrl.SetFileObjects(lclFile1, lclFile2)
            Else
                lclOverview.DisplayName = "Comparing " & lclFile1.ShortFileName & " to " & lclFile2.ShortFileName
                lclOverview.FileCtrl.SetFileObjects(lclFile1, lclFile2)
            End If
            xlApp.DisplayAlerts = True
            lclOverview.Show()
            Return lclOverview
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "OpenOverview2", ex.Message, W.FullName, Prefs.NotifyErrors)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Compares the workbook with the file named in a log entry, such as a backup, dated with the
    ''' log entry's time rather than the file's write time.
    ''' </summary>
    Private Function OpenOverviewWindow(ByVal W As Microsoft.Office.Interop.Excel.Workbook, ByVal CLI As XLChangeLogItem) As AuditorOverview
        Try
            Dim lclOverview As AuditorOverview = New AuditorOverview()
            lclOverview.Left = Prefs.OverviewLeft
            lclOverview.Top = Prefs.OverviewTop
            lclOverview.Height = Prefs.OverviewHeight
            lclOverview.Width = Prefs.OverviewWidth
            lclOverview.ErrorFile = ErrorFile
            If Prefs.WindowMaximized = True Then
                lclOverview.WindowState = System.Windows.Forms.FormWindowState.Maximized
            Else
                lclOverview.WindowState = System.Windows.Forms.FormWindowState.Normal
            End If
            lclOverview.DependentsLevels = Prefs.DependentsLevel
            lclOverview.PrecedentsLevels = Prefs.PrecedentsLevel

            Dim xlApp As Microsoft.Office.Interop.Excel.Application = W.Application
            Dim lclFile1 As XLFile = GetXLFile(W)
            If lclFile1 Is Nothing Then
                If Prefs.NotifyErrors Then MsgBox("Errors occured when opening the file.  Please see the log file at " & ErrorFile & " for list of errors.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
                Return Nothing
            End If
            Dim lclFile2 As XLFile = GetXLFile(xlApp, CLI.LogValue, CLI.LogDate)
            If lclFile2 Is Nothing Then
                lclOverview.DisplayName = "Auditing " & lclFile1.ShortFileName & " with errors"
                lclOverview.FileCtrl.SetFileObjects(lclFile1)
            ElseIf lclFile2.hadErrors Or lclFile1.hadErrors Then
                lclOverview.DisplayName = "Comparing " & lclFile1.ShortFileName & " to " & lclFile2.ShortFileName & " with errors"
                lclOverview.FileCtrl.SetFileObjects(lclFile1, lclFile2)
            Else
                lclOverview.DisplayName = "Comparing " & lclFile1.ShortFileName & " to " & lclFile2.ShortFileName
                lclOverview.FileCtrl.SetFileObjects(lclFile1, lclFile2)
            End If
            lclOverview.Show()
            Return lclOverview
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "OpenOverview3", ex.Message, W.FullName, Prefs.NotifyErrors)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts an open workbook to a temp XML Spreadsheet file and loads it into an XLFile.
    ''' Unsaved changes require the user's consent, and read-only workbooks with changes are
    ''' refused. Returns Nothing on refusal or on any conversion or load failure.
    ''' </summary>
    Private Function GetXLFile(ByVal W As Microsoft.Office.Interop.Excel.Workbook) As XLFile
        Dim lclTmpFName As String = GetNextTempFileName()
        Dim lclOldFName As String = W.FullName
        Dim lclFilter As Microsoft.Office.Interop.Excel.XlFileFormat = W.FileFormat
        If W.Saved = False And W.ReadOnly = False Then
            Dim lclYN As MsgBoxResult = MsgBox("The file needs to be saved. Save now?", MsgBoxStyle.YesNoCancel, "Auditor")
            ' Yes proceeds; both branches below write the workbook's current content to its file,
            ' so no separate save is needed here.
            If lclYN <> MsgBoxResult.Yes Then Return Nothing
        ElseIf W.Saved = False And W.ReadOnly = True Then
            MsgBox("Can't save a read-only file.  Please save manually.", MsgBoxStyle.Exclamation, "Spreadsheet Auditor")
            Return Nothing
        End If

        ' Password-protected workbooks are saved in place, saved as the temp XML file and then
        ' closed, so they are no longer open afterwards. The other branch saves back to the
        ' original name, so the workbook stays open on its own file.
        If W.HasPassword = True Then
            W.Application.DisplayAlerts = False
            isSaveEvent = True
            W.Save()
            W.SaveAs(lclTmpFName, Microsoft.Office.Interop.Excel.XlFileFormat.xlXMLSpreadsheet)
            W.Application.DisplayAlerts = True
            W.Close()
            isSaveEvent = False
        Else
            W.Application.DisplayAlerts = False
            ' A save entry is logged first so the temp copy and the re-saved original both contain
            ' it.
            Dim lclLogItem As XLChangeLogItem = New XLChangeLogItem(Now, XLChangeLogItem.LogEntryType.sSave, W.FullName, W.Application.UserName)
            WriteLogEntry(W, lclLogItem)
            isSaveEvent = True
            Try
                W.SaveAs(lclTmpFName, Microsoft.Office.Interop.Excel.XlFileFormat.xlXMLSpreadsheet)
            Catch ex As Exception
                Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "Error saving temporary file", ex.Message, lclTmpFName, Prefs.NotifyErrors)
                isSaveEvent = False
                W.Application.DisplayAlerts = True
                Return Nothing
            End Try
            isSaveEvent = True
            Try
                ' Saving back under the original name and format reattaches the open workbook to
                ' its own file. Alerts are off, so the overwrite prompt is suppressed.
                W.SaveAs(lclOldFName, lclFilter)
            Catch ex As Exception
                Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "Error reopening your spreadsheet.  Existing version can be reopened manually.", ex.Message, lclOldFName, Prefs.NotifyErrors)
                W.Close()
            End Try
            isSaveEvent = False
            W.Application.DisplayAlerts = True
        End If

        Dim lclFile As XLFile = New XLFile
        Try
            ' Read after the re-save, so the write time reflects that save.
            lclFile.LastWriteDate = IO.File.GetLastWriteTime(lclOldFName)
            lclFile.ErrorFile = ErrorFile
            lclFile.Load(lclTmpFName, lclOldFName)
            Return lclFile
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "An error occurred opening file", ex.Message, lclOldFName, Prefs.NotifyErrors)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a file from disk read-only with links not updated, saves it as a temp XML Spreadsheet
    ''' file, closes it and loads the temp file into an XLFile. The optional date at its default
    ''' value means the file's last write time is used instead. Returns Nothing on any failure.
    ''' </summary>
    Private Function GetXLFile(ByVal xlApp As Microsoft.Office.Interop.Excel.Application, ByVal FileName As String, Optional ByVal _WriteDate As DateTime = #1/1/1900#) As Object
        Dim lclTmpFName As String = GetNextTempFileName()
        If IO.File.Exists(FileName) = False Then
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "GetXLFile", "The file does not exist", FileName, Prefs.NotifyErrors)
            Return Nothing
        End If

        Dim lclWriteDate As DateTime
        If _WriteDate = #1/1/1900# Then
            lclWriteDate = IO.File.GetLastWriteTime(FileName)
        Else
            lclWriteDate = _WriteDate
        End If
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            xlApp.DisplayAlerts = False
            ' Because the workbook opens read-only, the WorkbookOpen event it raises is not
            ' processed as a change by NewProcessFileOpenEvent.
            wb = xlApp.Workbooks.Open(FileName, False, True)
            xlApp.DisplayAlerts = True
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "GetXLFile Open workbook", ex.Message, FileName, Prefs.NotifyErrors)
            Return Nothing
        End Try

        If (wb Is Nothing) = False Then
            Try
                isSaveEvent = True
                xlApp.DisplayAlerts = False
                wb.SaveAs(lclTmpFName, Microsoft.Office.Interop.Excel.XlFileFormat.xlXMLSpreadsheet)
                wb.Close(SaveChanges:=False)
                xlApp.DisplayAlerts = True
                isSaveEvent = False
            Catch ex As Exception
                Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "GetXLFile.SaveAsXML", ex.Message, FileName, Prefs.NotifyErrors)
                xlApp.DisplayAlerts = True
                isSaveEvent = False
                wb.Close(SaveChanges:=False)
                Return Nothing
            End Try
        Else
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "GetXLFile Open Workbook", "File is nothing", FileName, Prefs.NotifyErrors)
            Return Nothing
        End If
        Try
            Dim lclFile As XLFile = New XLFile
            lclFile.LastWriteDate = lclWriteDate
            lclFile.ErrorFile = ErrorFile
            lclFile.Load(lclTmpFName, FileName)
            Return lclFile
        Catch ex As Exception
            Dim lcl As ErrorHandler = New ErrorHandler(ErrorFile, "An error occurred opening file", ex.Message, FileName, Prefs.NotifyErrors)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Normally reuses one fixed temp name in the shared data folder, deleting any previous copy.
    ''' If that deletion fails, the first unused name of the form SSATemp_1.xml, SSATemp_2.xml and
    ''' so on is returned instead. The folder path is built directly here and must already exist.
    ''' </summary>
    Private Function GetNextTempFileName() As String
        Dim lclPath As String = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Northwind Labs\"
        Try
            If File.Exists(lclPath & "SSATemp.xml") Then File.Delete(lclPath & "SSATemp.xml")
            Return lclPath & "SSATemp.xml"
        Catch ex As Exception
            Dim i As Integer = 1
            While File.Exists(lclPath & "SSATemp_" & i & ".xml")
                i += 1
            End While
            Return lclPath & "SSATemp_" & i & ".xml"
        End Try

    End Function


    ' Public Registration Methods and properties

    Public Sub OpenAboutDialog()
        ' New registration details are accepted only when both fields are non-empty, at least one
        ' differs from the stored values and the administrator password check passes. They are
        ' then written encrypted through SaveRegistrationInfo.
        Dim lclDlg As NewAbout = New NewAbout
        lclDlg.RegisteredUser = rgsUser
        lclDlg.RegistrationKey = rgsKey
        lclDlg.InstallDate = rgsDate
        lclDlg.ShowDialog()
        If (lclDlg.RegisteredUser <> "" And lclDlg.RegistrationKey <> "") Then
            If (lclDlg.RegisteredUser <> rgsUser Or lclDlg.RegistrationKey <> rgsKey) Then
                If GetAdministratorPassword() Then
                    rgsUser = lclDlg.RegUser.Text
                    rgsKey = lclDlg.RegKey.Text
                    SaveRegistrationInfo()
                Else
                    MsgBox("You need Administrator Password to change registration info.", MsgBoxStyle.Information, "Spreadsheet Auditor")
                End If
            End If
        End If
        lclDlg.Dispose()
    End Sub

    Public Sub OpenOptionsDialog()
        Dim lclDlg As OptionsDialog = New OptionsDialog
        lclDlg.Preferences = Prefs
        lclDlg.AllowDev = DEVELOPERMODE
        ' Evaluated before the dialog opens, so the password prompt appears first whenever an
        ' administrator password is set.
        lclDlg.AdminAccess = GetAdministratorPassword()
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Application.ActiveWorkbook
        Dim lclOverride As String = GetOverrideSetting(wb)
        lclDlg.OverrideBackups.Text = lclOverride
        Dim lclResult As System.Windows.Forms.DialogResult = lclDlg.ShowDialog
        If lclResult = System.Windows.Forms.DialogResult.OK Then
            Prefs = lclDlg.Preferences
            ' After OK the new preferences are saved only for registered copies, and log-sheet
            ' visibility is reapplied to every open workbook.
            If isRegistered Then Prefs.Save(lclPreferencesFileName)
            For Each wk As Microsoft.Office.Interop.Excel.Workbook In Application.Workbooks
                ShowHideLogSheets(wk, Prefs.ShowLogSheet)
            Next
        ElseIf lclResult = System.Windows.Forms.DialogResult.Retry Then
            ' A Retry result serves as a separate command here rather than a retry of the dialog.
            DecodeLogSheet(Application.ActiveWorkbook)
        End If
        ' The backup override is stored whenever its text changed, whichever button closed the
        ' dialog.
        If lclDlg.OverrideBackups.Text <> lclOverride Then SetOverrideSetting(wb, lclDlg.OverrideBackups.Text)
        lclDlg.Dispose()
    End Sub


    Public Sub SaveandBackupNow()
        Dim lclWb As Microsoft.Office.Interop.Excel.Workbook = Application.ActiveWorkbook
        ' A workbook never saved has no directory in its FullName, so it takes the Save As branch.
        ' ForceBackup makes a backup regardless of the policy.
        If Path.GetDirectoryName(lclWb.FullName) = "" Then
            SaveSheetXLS(lclWb, True, True)
        Else
            SaveSheetXLS(lclWb, False, True)
        End If
    End Sub


    ''' <summary>
    ''' Help document expected next to the add-in assembly; OpenHelpFile does nothing when it is
    ''' absent.
    ''' </summary>
    Private hlpFileName As String = "Spreadsheet Auditor Help.pdf"
    Public Sub OpenHelpFile()
        Dim lclHelpLocation As String = Path.Combine(lclApplicationPath, hlpFileName)
        If File.Exists(lclHelpLocation) Then
            Dim prc As Process = New Process
            prc.StartInfo.FileName = lclHelpLocation
            ' Mono starts no opener for a document; on Unix the desktop's opener is xdg-open.
            If Environment.OSVersion.Platform = PlatformID.Unix Then prc.StartInfo.FileName = "xdg-open" : prc.StartInfo.Arguments = """" & lclHelpLocation & """"
            prc.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            ' On Windows the document path is started directly, so the shell's file association
            ' picks the viewer.
            prc.Start()
        End If
    End Sub

    ''' <summary>
    ''' An empty administrator password grants access without showing any dialog. Otherwise the
    ''' dialog must end with OK and an exact, case-sensitive match.
    ''' </summary>
    Public Function GetAdministratorPassword() As Boolean
        If AdminPassword = "" Then Return True
        Dim lclDlg As GetPasswordDlg = New GetPasswordDlg()
        Return (lclDlg.ShowDialog = System.Windows.Forms.DialogResult.OK AndAlso lclDlg.Password.Equals(AdminPassword))
    End Function

    ''' <summary>
    ''' Both fields are prefilled with the current password. On OK the new one is persisted; an
    ''' empty value makes GetAdministratorPassword grant access without a prompt and makes
    ''' SaveRegistrationInfo omit the fourth string.
    ''' </summary>
    Public Function SetAdministratorPassword() As Boolean
        Dim lclDlg As SetPasswordDlg = New SetPasswordDlg()
        lclDlg.PwdEntry.Text = AdminPassword
        lclDlg.PwdConfirm.Text = AdminPassword
        If lclDlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            AdminPassword = lclDlg.Password
            SaveRegistrationInfo()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shared by EncryptString and DecryptString. The vector text must give 16 ASCII bytes to fit
    ''' the 128-bit block. Changing any of the three makes stored registration files undecryptable,
    ''' and GetRegistrationInfo then resets and rewrites them.
    ''' </summary>
    Dim encryptInitVector As String = "IV_PLACEHOLDER16"
    Dim encryptSaltValues As String = "SALT_PLACEHOLDER"
    Dim encryptPassPhrase As String = "PASSPHRASE_PLACEHOLDER"
    ''' <summary>
    ''' Encrypts UTF-8 text with Rijndael in CBC mode under a 16-byte key derived by
    ''' Rfc2898DeriveBytes (PBKDF2) from the pass phrase and salt with two iterations. The result is
    ''' Base64 text, so it can be stored with BinaryWriter.Write(String).
    ''' </summary>
    Private Function EncryptString(ByVal S As String) As String
        Dim symmetricKey As RijndaelManaged
        Dim encryptor As ICryptoTransform
        Dim cipherText As Byte()
        Dim memStream As MemoryStream
        Dim cryptStream As CryptoStream
        Dim initVectorBytes As Byte()
        Dim saltValueBytes As Byte()
        Dim plainText As Byte()
        Dim password As Rfc2898DeriveBytes
        Dim encryptedValue As String = String.Empty

        initVectorBytes = Encoding.ASCII.GetBytes(encryptInitVector)
        saltValueBytes = Encoding.ASCII.GetBytes(encryptSaltValues)
        plainText = Encoding.UTF8.GetBytes(S)
        password = New Rfc2898DeriveBytes(encryptPassPhrase, saltValueBytes, 2)
        Dim keyBytes As Byte()
        Dim keySize As Integer
        keySize = 0
        ' 16 bytes selects a 128-bit key; DecryptString must request the same size from an
        ' identically seeded Rfc2898DeriveBytes.
        keySize = 16
        keyBytes = password.GetBytes(keySize)
        symmetricKey = New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
        memStream = New MemoryStream()
        cryptStream = New CryptoStream(memStream, encryptor, CryptoStreamMode.Write)
        cryptStream.Write(plainText, 0, plainText.Length)
        ' FlushFinalBlock adds the default PKCS7 padding, so the output grows to the next multiple
        ' of 16 bytes: a 9-byte input gives 16 bytes and a 16-byte input gives 32.
        cryptStream.FlushFinalBlock()
        cipherText = memStream.ToArray()
        memStream.Close()
        cryptStream.Close()
        EncryptString = Convert.ToBase64String(cipherText)
    End Function

    ''' <summary>
    ''' Inverse of EncryptString with the same vector, salt, pass phrase, iteration count and key
    ''' size. Malformed Base64 or a mismatched key throws, and GetRegistrationInfo's handlers catch
    ''' that.
    ''' </summary>
    Private Function DecryptString(ByVal S As String) As String
        Dim cipherTextBytes As Byte()
        Dim symmetricKey As RijndaelManaged
        Dim decrypter As ICryptoTransform
        Dim memStream As MemoryStream
        Dim cryptStream As CryptoStream
        Dim initVectorBytes As Byte()
        Dim saltValueBytes As Byte()
        Dim plainTextBytes As Byte()
        Dim byteCount As Integer
        Dim password As Rfc2898DeriveBytes

        initVectorBytes = Encoding.ASCII.GetBytes(encryptInitVector)
        saltValueBytes = Encoding.ASCII.GetBytes(encryptSaltValues)
        cipherTextBytes = Convert.FromBase64String(S)
        password = New Rfc2898DeriveBytes(encryptPassPhrase, saltValueBytes, 2)
        Dim keyBytes As Byte()
        Dim keysize As Integer
        keysize = 16
        keyBytes = password.GetBytes(keysize)
        symmetricKey = New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        decrypter = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        memStream = New MemoryStream(cipherTextBytes)
        cryptStream = New CryptoStream(memStream, decrypter, CryptoStreamMode.Read)
        ' ReDim gives Length + 1 elements. The plaintext is never longer than the ciphertext, and
        ' byteCount limits the decoded text to the bytes actually read.
        ReDim plainTextBytes(cipherTextBytes.Length)
        byteCount = cryptStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        memStream.Close()
        cryptStream.Close()
        DecryptString = Encoding.UTF8.GetString(plainTextBytes, 0, byteCount)
    End Function

    Public Sub RunMacro(ByVal Key As String, ByVal onObject As Object)

    End Sub

    Public Sub AddMacro(ByVal Key As String, ByVal W As Microsoft.Office.Interop.Excel.Workbook)

    End Sub

End Class
