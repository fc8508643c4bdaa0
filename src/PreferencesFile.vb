''' <summary>
''' Holds user preferences as public fields with built-in defaults and keeps them in a binary file
''' through BinaryFormatter. Save copies the fields into a PreferencesFileStream2 and writes it.
''' Load first reads that layout, and if this fails it reopens the file and reads the older
''' PreferencesFileStream layout. Only fields present in the layout that was read are replaced, and
''' a missing file leaves every default in place. The nested classes define the on-disk formats, so
''' their field names and types decide which existing files can still be read.
''' </summary>
Public Class PreferencesFile

    Public OverviewLeft As Integer = 100
    Public OverviewTop As Integer = 100
    Public OverviewWidth As Integer = 1000
    Public OverviewHeight As Integer = 800
    Public WindowMaximized As Boolean = False
    ''' <summary>
    ''' Kept as text with the [CurrPath] token in it; nothing in this class expands it.
    ''' </summary>
    Public BackupDirectory As String = "[CurrPath]\Auditor Backups\"

    Public PrecedentsLevel As Integer = 3
    Public DependentsLevel As Integer = 3
    ''' <summary>
    ''' Both file layouts store BackupType by its underlying number, so inserting or reordering
    ''' members changes what saved files mean.
    ''' </summary>
    Public Enum BackupTypes
        FullBackup
        OnceaDay
        EveryWeek
        EveryMonth
        Never
    End Enum

    Public BackupType As BackupTypes = BackupTypes.EveryWeek
    Public RngDisplayCurrent As Boolean = False
    Public RngDisplayRefs As Boolean = False
    Public ShowLogSheet As Boolean = False
    Public NotifyErrors As Boolean = True
    ''' <summary>
    ''' Set when the object is built; Load replaces it from a newer file or resets it to Today for
    ''' an older one.
    ''' </summary>
    Public CreateDate As Date = Today



    ''' <summary>
    ''' Any failure in the newer read sends control to the fallback, including when an older object
    ''' can't be assigned to PreferencesFileStream2.
    ''' </summary>
    Public Sub Load(ByVal FileName As String)

        If System.IO.File.Exists(FileName) Then

            Dim FS As System.IO.FileStream = New System.IO.FileStream(FileName, System.IO.FileMode.Open)

            Dim F As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Try
                Dim PFS As New PreferencesFileStream2
                PFS = F.Deserialize(FS)
                FS.Close()
                OverviewLeft = PFS.OverviewLeft
                OverviewHeight = PFS.OverviewHeight
                OverviewTop = PFS.OverviewTop
                OverviewWidth = PFS.OverviewWidth
                WindowMaximized = PFS.WindowMaximized
                BackupDirectory = PFS.BackupDirectory
                PrecedentsLevel = PFS.PrecedentsLevel
                DependentsLevel = PFS.DependentsLevel
                BackupType = PFS.BackupType
                RngDisplayCurrent = PFS.RngDisplayCurrent
                RngDisplayRefs = PFS.RngDisplayRefs
                ' Save always writes False here, so files written by this class load it as False.
                ShowLogSheet = PFS.ShowLogSheet
                NotifyErrors = PFS.NotifyErrors
                CreateDate = PFS.CreateDate
            Catch ex As Exception

                ' Try the older file format.

                FS.Close()

                ' A fresh stream starts again at the beginning of the file, since the first read
                ' moved the position.
                Dim FS2 As System.IO.FileStream = New System.IO.FileStream(FileName, System.IO.FileMode.Open)

                Dim F2 As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                Dim PFS As New PreferencesFileStream
                ' If the older format also fails, the stream is still closed and the exception
                ' leaves Load with every field unchanged.
                Try
                    PFS = F2.Deserialize(FS2)
                Finally
                    FS2.Close()
                End Try
                OverviewLeft = PFS.OverviewLeft
                OverviewHeight = PFS.OverviewHeight
                OverviewTop = PFS.OverviewTop
                OverviewWidth = PFS.OverviewWidth
                WindowMaximized = PFS.WindowMaximized
                BackupDirectory = PFS.BackupDirectory
                PrecedentsLevel = PFS.PrecedentsLevel
                DependentsLevel = PFS.DependentsLevel
                BackupType = PFS.BackupType
                RngDisplayCurrent = PFS.RngDisplayCurrent
                RngDisplayRefs = PFS.RngDisplayRefs
                ' The older layout has no NotifyErrors or CreateDate, so they get fixed values,
                ' while ShowLogSheet keeps its current value.
                NotifyErrors = True
                CreateDate = Today

            End Try
        End If

    End Sub

    ''' <summary>
    ''' FileMode.Create replaces any existing file of that name.
    ''' </summary>
    Public Sub Save(ByVal FileName As String)
        Dim PFS As New PreferencesFileStream2

        PFS.OverviewLeft = OverviewLeft
        PFS.OverviewHeight = OverviewHeight
        PFS.OverviewTop = OverviewTop
        PFS.OverviewWidth = OverviewWidth
        PFS.WindowMaximized = WindowMaximized
        PFS.BackupDirectory = BackupDirectory
        PFS.DependentsLevel = DependentsLevel
        PFS.PrecedentsLevel = PrecedentsLevel
        PFS.BackupType = BackupType
        PFS.RngDisplayCurrent = RngDisplayCurrent
        PFS.RngDisplayRefs = RngDisplayRefs
        PFS.ShowLogSheet = False
        PFS.NotifyErrors = NotifyErrors
        PFS.CreateDate = CreateDate

        Dim FS As System.IO.FileStream = New System.IO.FileStream(FileName, System.IO.FileMode.Create)

        Dim F As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        F.Serialize(FS, PFS)
        FS.Close()
    End Sub

    ''' <summary>
    ''' The newer file layout, with the same fields and defaults as PreferencesFile itself.
    ''' </summary>
    <Serializable()> Private Class PreferencesFileStream2


        Public OverviewLeft As Integer = 100
        Public OverviewTop As Integer = 100
        Public OverviewWidth As Integer = 1000
        Public OverviewHeight As Integer = 800
        Public WindowMaximized As Boolean = False
        Public BackupDirectory As String = "[CurrPath]\Auditor Backups\"

        Public PrecedentsLevel As Integer = 3
        Public DependentsLevel As Integer = 3

        Public BackupType As PreferencesFile.BackupTypes = PreferencesFile.BackupTypes.EveryWeek
        Public RngDisplayCurrent As Boolean = False
        Public RngDisplayRefs As Boolean = False
        Public ShowLogSheet As Boolean = False
        Public NotifyErrors As Boolean = True
        Public CreateDate As Date = Today


    End Class

    ''' <summary>
    ''' The older layout; Load copies only the fields it shares with PreferencesFile, and the rest
    ''' are ignored.
    ''' </summary>
    <Serializable()> Private Class PreferencesFileStream


        Public OverviewLeft As Integer = 100
        Public OverviewTop As Integer = 100
        Public OverviewWidth As Integer = 1000
        Public OverviewHeight As Integer = 800
        Public WindowMaximized As Boolean = False
        Public BackupDirectory As String = "[CurrPath]\Auditor Backups\"
        Public RegisteredUser As String = ""
        Public RegistrationKey As String = ""
        Public DefaultZoom As String = "All"
        Public HistoryPath As String = ""
        Public PrecedentsLevel As Integer = 3
        Public DependentsLevel As Integer = 3
        Public OldStyleDepPrec As Boolean = False
        Public DisableAddin As Boolean = False
        Public DeveloperMode As Boolean = True

        ''' <summary>
        ''' Its default differs from the EveryWeek default used by the newer layout.
        ''' </summary>
        Public BackupType As PreferencesFile.BackupTypes = PreferencesFile.BackupTypes.OnceaDay
        Public RngDisplayCurrent As Boolean = False
        Public RngDisplayRefs As Boolean = False

    End Class


End Class
