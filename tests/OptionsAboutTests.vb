Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Xunit

Public Class OptionsAboutTests
    ''' <summary>
    ''' This searches nested controls too. First throws when no control of that type has the name.
    ''' </summary>
    Private Shared Function Ctl(Of T As Control)(ByVal F As Form, ByVal Name As String) As T
        Return AddInHarness.AllControls(F).OfType(Of T)().First(Function(C) C.Name = Name)
    End Function

    ''' <summary>Queues an answer that does Act, then clicks OK.</summary>
    Private Shared Sub AnswerThenOK(ByVal Act As Action(Of Form))
        AddInHarness.Answer(Sub(F)
                                Act(F)
                                AddInHarness.ClickButton(F, "OK")
                            End Sub)
    End Sub

    ''' <summary>Queues the answer to the password prompt and notes that it came and how it shows the entry.</summary>
    Private Shared Sub AnswerPassword(ByVal Seen As List(Of String), ByVal Pwd As String)
        ' It records the dialog's name and its PasswordChar; the final check expects "*".
        AddInHarness.Answer(Sub(F)
                                Seen.Add(F.Name & " " & Ctl(Of TextBox)(F, "PwdEntry").PasswordChar)
                                Ctl(Of TextBox)(F, "PwdEntry").Text = Pwd
                                AddInHarness.ClickButton(F, "OK")
                            End Sub)
    End Sub

    <Fact>
    Public Sub Options_SavesThePreferencesForTheNextStart_WritesTheOverride_AndShowsTheLogSheets()
        ' The trailing slash is kept verbatim, as the reread value shows.
        Dim Backups As String = Path.Combine(Path.GetTempPath(), "ssa-backups") & "/"
        Using H As New AddInHarness()
            Dim W1 As Excel.Workbook = H.App.Workbooks.Open(H.MakeBook("One.xlsx", {"1"}))
            Dim W2 As Excel.Workbook = H.App.Workbooks.Open(H.MakeBook("Two.xlsx", {"2"}))
            AddInHarness.Answer(Sub(F)
                                    Ctl(Of TextBox)(F, "HistoryBox").Text = Backups
                                    Ctl(Of ComboBox)(F, "BackupType").Text = "Daily"
                                    Ctl(Of NumericUpDown)(F, "PrecedentsLevel").Value = 5
                                    Ctl(Of NumericUpDown)(F, "DependentsLevel").Value = 4
                                    Ctl(Of CheckBox)(F, "MaximizeChk").Checked = True
                                    Ctl(Of CheckBox)(F, "NotifyErrors").Checked = False
                                    Ctl(Of CheckBox)(F, "ShowLogSheetChk").Checked = True
                                    Ctl(Of ComboBox)(F, "OverrideBackups").Text = "Never"
                                    AddInHarness.ClickButton(F, "OK")
                                End Sub)
            H.Button("Options").PerformClick()
            ' The override goes to the log sheet of the workbook opened last. The other workbook
            ' keeps "User".
            Assert.Equal("Never", W2.Worksheets("SSALog").Cells(1, 4).Value)
            Assert.Equal("User", W1.Worksheets("SSALog").Cells(1, 4).Value)
            For Each W As Excel.Workbook In {W1, W2}
                ' Showing the log sheet applies to every open workbook.
                Assert.Equal(Excel.XlSheetVisibility.xlSheetVisible, W.Worksheets("SSALog").Visible)
            Next
            ' Cancel keeps the preferences but still writes a changed override.
            AddInHarness.Answer(Sub(F)
                                    Ctl(Of ComboBox)(F, "OverrideBackups").Text = "Weekly"
                                    AddInHarness.ClickButton(F, "Cancel")
                                End Sub)
            H.Button("Options").PerformClick()
            ' Cancel still writes the changed override to that workbook's log.
            Assert.Equal("Weekly", W2.Worksheets("SSALog").Cells(1, 4).Value)
            Assert.Equal(Excel.XlSheetVisibility.xlSheetVisible, W1.Worksheets("SSALog").Visible)
            AddInHarness.Answer(Sub(F)
                                    Ctl(Of CheckBox)(F, "ShowLogSheetChk").Checked = False
                                    AddInHarness.ClickButton(F, "OK")
                                End Sub)
            H.Button("Options").PerformClick()
            For Each W As Excel.Workbook In {W1, W2}
                ' Unchecking the box hides the log sheets as very hidden, so the Sheets tab cannot
                ' show them.
                Assert.Equal(Excel.XlSheetVisibility.xlSheetVeryHidden, W.Worksheets("SSALog").Visible)
            Next
        End Using
        ' The restart keeps the data folder, so the dialog shows what the last OK saved.
        Using H As New AddInHarness(FreshInstall:=False)
            Dim Shown As New List(Of Object)
            AddInHarness.Answer(Sub(F)
                                    Shown.AddRange({Ctl(Of TextBox)(F, "HistoryBox").Text, Ctl(Of ComboBox)(F, "BackupType").Text,
                                                    Ctl(Of NumericUpDown)(F, "PrecedentsLevel").Value, Ctl(Of NumericUpDown)(F, "DependentsLevel").Value,
                                                    Ctl(Of CheckBox)(F, "MaximizeChk").Checked, Ctl(Of CheckBox)(F, "NotifyErrors").Checked,
                                                    Ctl(Of CheckBox)(F, "ShowLogSheetChk").Checked})
                                    AddInHarness.ClickButton(F, "Cancel")
                                End Sub)
            H.Button("Options").PerformClick()
            ' NumericUpDown.Value is Decimal, hence 5D and 4D. The show flag is False, as last
            ' saved.
            Assert.Equal(New Object() {Backups, "Daily", 5D, 4D, True, False, False}, Shown.ToArray())
        End Using
    End Sub

    ''' <summary>The trial state shown, and a user and key entered, which a key that does not validate leaves in the trial.</summary>
    <Theory>
    <InlineData(0, "10 days left in Trial Period.", True)>
    <InlineData(11, "Trial period has expired.", False)>
    Public Sub About_ShowsTheTrialState_AndStoresTheUserAndKey(ByVal DaysAgo As Integer, ByVal State As String, ByVal Enabled As Boolean)
        ' This start only installs; the registration date can be rewritten once it has ended.
        Using H As New AddInHarness()
        End Using
        AddInHarness.SetRegistrationDate(DaysAgo)
        Dim Shown As New List(Of String)
        Using H As New AddInHarness(FreshInstall:=False)
            AddInHarness.Answer(Sub(F)
                                    ' Label3 carries the trial state text.
                                    Shown.Add(Ctl(Of Label)(F, "Label3").Text)
                                    Ctl(Of TextBox)(F, "RegUser").Text = "Jane Doe"
                                    Ctl(Of TextBox)(F, "RegKey").Text = "NOTAVALIDKEY-1234567890AB"
                                    AddInHarness.ClickButton(F, "OK")
                                End Sub)
            H.Button("About").PerformClick()
        End Using
        ' A new start reads back the stored user and key.
        Using H As New AddInHarness(FreshInstall:=False)
            AddInHarness.Answer(Sub(F)
                                    Shown.AddRange({Ctl(Of TextBox)(F, "RegUser").Text, Ctl(Of TextBox)(F, "RegKey").Text, Ctl(Of Label)(F, "Label3").Text})
                                    AddInHarness.ClickButton(F, "OK")
                                End Sub)
            H.Button("About").PerformClick()
            ' The state is the same both times, so an invalid key leaves the trial as it was.
            Assert.Equal({State, "Jane Doe", "NOTAVALIDKEY-1234567890AB", State}, Shown)
            ' Options stays enabled only while the trial runs: 0 days ago is enabled, 11 is not.
            Assert.Equal(Enabled, H.Button("Options").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Password_SetInAbout_IsAskedByOptionsAndAboutFromThenOn()
        Dim Seen As New List(Of String)
        Using H As New AddInHarness()
            ' No password yet: the Password button goes straight to the new one, asked twice.
            ' Dialogs opened from a dialog's button are answered after the answer's own turn ends.
            AddInHarness.Answer(Sub(F) F.BeginInvoke(Sub()
                                                         AddInHarness.ClickButton(F, "Password")
                                                         AddInHarness.ClickButton(F, "OK")
                                                     End Sub))
            AddInHarness.Answer(Sub(F) F.BeginInvoke(Sub()
                                                         Seen.Add(F.Name)
                                                         Ctl(Of TextBox)(F, "PwdEntry").Text = "Secret"
                                                         ' The mismatched confirmation makes OK open a
                                                         ' message box. The third queued answer reads its
                                                         ' title and clicks OK while ClickButton is still
                                                         ' waiting. This is why the title comes before "True"
                                                         ' in Seen.
                                                         Ctl(Of TextBox)(F, "PwdConfirm").Text = "Secreat"
                                                         AddInHarness.ClickButton(F, "OK")
                                                         ' After the message the dialog stays open; the
                                                         ' matching entry then closes it.
                                                         Seen.Add(F.Visible.ToString())
                                                         Ctl(Of TextBox)(F, "PwdConfirm").Text = "Secret"
                                                         AddInHarness.ClickButton(F, "OK")
                                                         Seen.Add(F.Visible.ToString())
                                                     End Sub))
            AnswerThenOK(Sub(F) Seen.Add(F.Text))
            H.Button("About").PerformClick()
        End Using
        Using H As New AddInHarness(FreshInstall:=False)
            ' A wrong password leaves the folder and type locked; the right one unlocks them.
            For Each Pwd As String In {"secret", "Secret"}
                Dim Locks As New List(Of Boolean)
                ' The password prompt comes before the Options dialog, so its answer is queued
                ' first.
                AnswerPassword(Seen, Pwd)
                AddInHarness.Answer(Sub(F)
                                        Locks.AddRange({Ctl(Of TextBox)(F, "HistoryBox").Enabled, Ctl(Of ComboBox)(F, "BackupType").Enabled, Ctl(Of ComboBox)(F, "OverrideBackups").Enabled})
                                        AddInHarness.ClickButton(F, "Cancel")
                                    End Sub)
                H.Button("Options").PerformClick()
                ' Only the right password enables the history folder and backup type. The override
                ' box is enabled either way.
                Assert.Equal({Pwd = "Secret", Pwd = "Secret", True}, Locks)
            Next
            ' About asks it before a registration change is stored.
            Dim Stored As String = Nothing
            For Each Pwd As String In {"wrong", "Secret"}
                AddInHarness.Answer(Sub(F)
                                        Ctl(Of TextBox)(F, "RegUser").Text = "Jane Doe"
                                        Ctl(Of TextBox)(F, "RegKey").Text = "NOTAVALIDKEY-1234567890AB"
                                        AddInHarness.ClickButton(F, "OK")
                                    End Sub)
                AnswerPassword(Seen, Pwd)
                ' A wrong password brings a message box, which needs one more answer.
                If Pwd = "wrong" Then AddInHarness.AnswerWith("OK")
                H.Button("About").PerformClick()
                ' A second About shows the stored user. It is empty after the wrong password
                ' because nothing was stored.
                AnswerThenOK(Sub(F) Stored = Ctl(Of TextBox)(F, "RegUser").Text)
                H.Button("About").PerformClick()
                Assert.Equal(If(Pwd = "wrong", "", "Jane Doe"), Stored)
            Next
        End Using
        ' Seen holds the set-password dialog, the message title, and its two visibility checks.
        ' Then come four password prompts: two from Options and two from About, each showing "*".
        Assert.Equal({"SetPasswordDlg", "Spreadsheet Auditor", "True", "False", "GetPasswordDlg *", "GetPasswordDlg *", "GetPasswordDlg *", "GetPasswordDlg *"}, Seen)
    End Sub

    <Fact>
    Public Sub Help_HandsTheFileBesideTheAddInToTheOpener_AndDoesNothingWhenItIsMissing()
        Using H As New AddInHarness()
            Dim Opened As String = Path.Combine(H.Folder, "opened.txt")
            ' The script appends its first argument to opened.txt, one line per call.
            File.WriteAllText(Path.Combine(H.Folder, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> '" & Opened & "'" & vbLf)
            Process.Start("chmod", "+x """ & Path.Combine(H.Folder, "xdg-open") & """").WaitForExit()
            Dim OldPath As String = Environment.GetEnvironmentVariable("PATH")
            ' The add-in's folder (a shadow copy under the test runner) holds the help file as installed.
            Dim Help As String = Path.Combine(Path.GetDirectoryName(GetType(SpreadsheetAuditor.ThisAddIn).Assembly.Location), "Spreadsheet Auditor Help.pdf")
            ' The bytes are read from the test's own copy, so the installed file can be deleted
            ' and later restored.
            Dim Pdf As Byte() = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Spreadsheet Auditor Help.pdf"))
            Try
                ' With the test folder first in PATH, the script is found before any other opener.
                Environment.SetEnvironmentVariable("PATH", H.Folder & ":" & OldPath)
                If File.Exists(Help) Then File.Delete(Help)
                ' With the help file missing, this click must not call the opener.
                H.Button("Help").PerformClick()
                File.WriteAllBytes(Help, Pdf)
                H.Button("Help").PerformClick()
                ' The opener runs as a separate process, so the file can appear late; the wait is
                ' bounded at five seconds.
                Dim Until As Date = Now.AddSeconds(5)
                While Not File.Exists(Opened) AndAlso Now < Until
                    Threading.Thread.Sleep(50)
                End While
                ' Exactly one line means only the second click called the opener.
                Assert.Equal({Help}, File.ReadAllLines(Opened))
            Finally
                ' PATH is restored even when an assertion fails, so later tests see the usual
                ' opener.
                Environment.SetEnvironmentVariable("PATH", OldPath)
            End Try
        End Using
    End Sub
End Class
