Imports System.Security.Cryptography
Imports System.Text

Public Class NewAbout
    Private lclInstallDate As Date
    Private rgsValidChars As String = "0123456789ABCDEFGHJKLMNPQRTUVWXY"

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub NewAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Set the title of the form.
        Dim applicationTitle As String
        If My.Application.Info.Title <> "" Then
            applicationTitle = My.Application.Info.Title
        Else
            applicationTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = "About Spreadsheet Auditor"
        ' Initialize all of the text displayed on the About Box.
        Me.LabelVersion.Text = [String].Format("Version {0}", My.Application.Info.Version.ToString)
        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Me.LabelCompanyName.Text = "VelreRen"

    End Sub

    Public Property RegisteredUser As String
        Get
            Return RegUser.Text
        End Get
        Set(ByVal Value As String)
            RegUser.Text = Value
        End Set
    End Property

    Public Property RegistrationKey As String

        Get
            Return RegKey.Text
        End Get
        Set(ByVal Value As String)
            RegKey.Text = Value
        End Set
    End Property

    Public Property InstallDate As Date
        Get
            Return lclInstallDate
        End Get
        Set(ByVal value As Date)
            lclInstallDate = value
            SetRegisteredLabel()
        End Set
    End Property

    Private Function ValidKey(regKey As String, extraData As String) As Boolean
        ' The first nine characters of the registration key and the extra data are hashed,
        ' and every byte of the hash is mapped to a valid character appended to the key.

        ' This function returns true or false depending on wether the validation is
        ' successfull or not.

        ' regKey - Registration key
        ' extraData - Data that is unique to the user of product. Should be the same as the
        '             extra data used when when the hash was created to create the registration
        '             key.

        Dim strValue As String
        Dim bytes() As Byte
        Dim Hash As MD5
        Dim i As Int32

        ' Check if no registration key was entered.
        If regKey = "" Then Return False
        ' Check if key is valid length.
        If regKey.Length < 10 Then Return False
        strValue = regKey.Substring(0, 9)


        ' Create a byte array of the significant positions in the registration key
        ' and the extra data passed to the function.
        Hash = MD5.Create()  ' instantiate a hash object.
        ' Create a unicode encoding object.
        Dim encoder As New UnicodeEncoding

        ' Encode data into bytes() to be used to create a hash digest.
        bytes = Hash.ComputeHash(encoder.GetBytes(strValue & extraData))
        Dim chkValue As String
        chkValue = strValue

        For i = 0 To bytes.Length - 1
            Dim pos As Integer
            pos = bytes(i) Mod rgsValidChars.Length
            chkValue = chkValue & rgsValidChars.Chars(pos)
        Next
        Return (chkValue.Equals(regKey))
    End Function

    Private Sub SetRegisteredLabel()

        If ValidKey(RegistrationKey, RegisteredUser) Then
            Label3.Text = "Registered"
        Else
            Dim iDaysLeft As Integer
            Dim dteExpiration As Date
            Dim lngTrialPeriodDays As Integer

            lngTrialPeriodDays = 10
            If RegistrationKey = "20 Day Extension" Then
                lngTrialPeriodDays = lngTrialPeriodDays + 20
            End If
            dteExpiration = DateAdd(DateInterval.Day, lngTrialPeriodDays, lclInstallDate)
            iDaysLeft = DateDiff(DateInterval.Day, Today(), dteExpiration)
            If iDaysLeft < 0 Then
                Label3.Text = "Trial period has expired."
            Else
                Label3.Text = CStr(iDaysLeft) & " days left in Trial Period."
            End If
        End If
    End Sub

    Private Sub RegKey_TextChanged(sender As System.Object, e As System.EventArgs) Handles RegKey.TextChanged
        SetRegisteredLabel()
    End Sub

    Private Sub SetPwdButton_Click(sender As System.Object, e As System.EventArgs) Handles SetPwdButton.Click
        If Globals.ThisAddIn.GetAdministratorPassword() Then
            Globals.ThisAddIn.SetAdministratorPassword()
        End If
    End Sub
End Class
