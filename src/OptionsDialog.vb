''' <summary>
''' A modal options form that copies a PreferencesFile to and from its controls. The setter loads
''' the controls from a given object, and the getter builds a new object from their current state.
''' AdminAccess locks or unlocks the backup settings, and AllowDev shows or hides GroupBox3. Each of
''' the three buttons closes the form with its own DialogResult, so the caller checks DialogResult
''' before reading Preferences.
''' </summary>
Public Class OptionsDialog
    ''' <summary>
    ''' Defaults to True, but HistoryBox and BackupType are only enabled or disabled when
    ''' AdminAccess is assigned, not by this default.
    ''' </summary>
    Private lclAdmin As Boolean = True

    Public Property Preferences() As PreferencesFile
        Get
            ' Each read builds a fresh object, so two reads give separate instances that reflect
            ' the controls at the time of each read.
            Preferences = New PreferencesFile
            Preferences.BackupDirectory = HistoryBox.Text
            Preferences.WindowMaximized = MaximizeChk.Checked
            Preferences.NotifyErrors = NotifyErrors.Checked
            Preferences.DependentsLevel = CInt(DependentsLevel.Value)
            Preferences.PrecedentsLevel = CInt(PrecedentsLevel.Value)

            ' The match is exact, so text outside these five strings (for example "always") leaves
            ' BackupType at whatever a new PreferencesFile holds.
            Select Case BackupType.Text
                Case "Always"
                    Preferences.BackupType = PreferencesFile.BackupTypes.FullBackup
                Case "Daily"
                    Preferences.BackupType = PreferencesFile.BackupTypes.OnceaDay
                Case "Weekly"
                    Preferences.BackupType = PreferencesFile.BackupTypes.EveryWeek
                Case "Monthly"
                    Preferences.BackupType = PreferencesFile.BackupTypes.EveryMonth
                Case "Never"
                    Preferences.BackupType = PreferencesFile.BackupTypes.Never
            End Select

            Preferences.ShowLogSheet = ShowLogSheetChk.Checked
        End Get

        Set(value As PreferencesFile)
            HistoryBox.Text = value.BackupDirectory
            MaximizeChk.Checked = value.WindowMaximized
            NotifyErrors.Checked = value.NotifyErrors
            DependentsLevel.Value = value.DependentsLevel
            PrecedentsLevel.Value = value.PrecedentsLevel
            ShowLogSheetChk.Checked = value.ShowLogSheet

            ' A BackupType outside these five cases leaves the combo box text as it was.
            Select Case value.BackupType
                Case PreferencesFile.BackupTypes.FullBackup
                    BackupType.Text = "Always"
                Case PreferencesFile.BackupTypes.OnceaDay
                    BackupType.Text = "Daily"
                Case PreferencesFile.BackupTypes.EveryWeek
                    BackupType.Text = "Weekly"
                Case PreferencesFile.BackupTypes.EveryMonth
                    BackupType.Text = "Monthly"
                Case PreferencesFile.BackupTypes.Never
                    BackupType.Text = "Never"
            End Select
        End Set
    End Property

    Public Property AllowDev() As Boolean
        Get
            AllowDev = GroupBox3.Visible
        End Get
        Set(value As Boolean)
            GroupBox3.Visible = value
        End Set
    End Property

    Public Property AdminAccess() As Boolean
        Get
            AdminAccess = lclAdmin
        End Get
        Set(value As Boolean)
            lclAdmin = value
            HistoryBox.Enabled = lclAdmin
            BackupType.Enabled = lclAdmin
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub DecodeLogSheetBtn_Click(sender As System.Object, e As System.EventArgs) Handles DecodeLogSheetBtn.Click
        ' Retry serves as a third outcome, so the caller can tell a log-sheet decode request apart
        ' from OK and Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.Retry
        Me.Close()
    End Sub
End Class
