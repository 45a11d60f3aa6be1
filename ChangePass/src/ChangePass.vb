' Shows a dialog that changes a user's password through a late-bound credential provider COM
' object, with the account prefilled from saved settings, from command-line options or from a card
' reader found by ServiceHelper.CardReaderWithI2c. The constructor loads saved values. The Load
' handler then applies command-line options and card data and decides which controls stay enabled.
' The click handler checks the input, verifies the old password, performs the change and, on
' success, exits the application. Flags set during loading decide how the click handler treats the
' two option checkboxes and whether settings are saved, and progress and results go out as
' PipeClient.Main messages.
Imports System.Threading
Imports System
Imports Microsoft.Win32
Imports Selravio.Library
Imports System.Runtime.InteropServices

' Version 2019.02.28.0

Public Class ChangePass
    ''' <summary>
    ''' The My.Application collection holds only the arguments, without the program path, so a count
    ''' of zero means the dialog was started without options.
    ''' </summary>
    Private CommandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

    ''' <summary>
    ''' Guard shared by the two CheckedChanged handlers. Setting one checkbox from inside the
    ''' other's handler raises the second handler, and this flag stops that nested call from acting
    ''' again.
    ''' </summary>
    Dim CheckLock As Boolean = False
    ''' <summary>
    ''' Set once any command-line option is present. A successful change then leaves My.Settings
    ''' untouched, so values passed for one run are not stored as defaults.
    ''' </summary>
    Dim DoNotSaveSettings As Boolean = False
    ''' <summary>
    ''' While False, Button1_Click clears both option checkboxes before validating, which forbids
    ''' reusing the old password. Card reads, user-name options and enabled:all set it to True so
    ''' the checkbox states are kept.
    ''' </summary>
    Dim DoNotAllowDisableofOption As Boolean = False
    ''' <summary>
    ''' Set only by the option enabled:all. It keeps the password fields and button usable even when
    ''' no card reader is found.
    ''' </summary>
    Dim AllEnabled As Boolean = False
    ''' <summary>
    ''' Holds "true" while a click is being processed, so a second click during the sleeps and
    ''' provider calls is ignored.
    ''' </summary>
    Dim ButtonLock As String = ""

    Public Sub New()
        ' Any failure while loading settings is skipped, so the form still opens with whatever
        ' fields were already filled.
        On Error Resume Next
        InitializeComponent()

        ' Reload re-reads stored values before they are copied into the fields.
        My.Settings.Reload()

        If My.Settings.domain <> "" Then
            domain.Text = My.Settings.domain
        End If
        If My.Settings.username <> "" Then
            username.Text = My.Settings.username
        End If
        AllowSamePass.Checked = My.Settings.samepass
        ForceUsername.Checked = My.Settings.force
        ' With no saved domain, the standard login domain is used, trimmed of spaces.
        If domain.Text = "" Then
            domain.Text = Trim(ServiceHelper.StandardLoginDomain)
        End If

        ' Domain and user name are never typed by hand. They come only from settings, options or
        ' the card, and stay read-only.
        domain.Enabled = False
        username.Enabled = False

        Err.Clear()
    End Sub
    Private Sub ChangePass_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Dim Cmd As String = ""
        Dim CmdArr() As String = {}
        Dim CmdLine As String = ""
        Dim CmdType As String = ""
        Dim CmdValue As String = ""

        Dim cmdAccount As String = ""
        Dim cmdDomain As String = ""

        Dim useri2c As Object = Nothing
        Dim i2cReaderIndex As Integer = -1

        Dim loopindex As Integer = 0
        ' The language is read from the 32-bit HKLM view and, if present, copied to HKCU before
        ' FixLanguage runs, so the per-user setting follows the machine one.
        Dim Language As String = Trim(ServiceHelper.RegRead("HKLM\Software\Selravio\PDF\language", ServiceHelper.BitHives.Bit32))

        ' The three result messages are first reset to null, so a listener sees no stale
        ' credentials if the dialog closes without a successful change.
        PipeClient.Main("add:ChangePassUser:null")
        PipeClient.Main("add:ChangePassDomain:null")
        PipeClient.Main("add:ChangePassPass:null")

        Logge.LogFileName = "ChangePass.log"

        If Language <> "" Then
            ServiceHelper.RegWrite("HKCU\Software\Selravio\PDF\language", Language, ServiceHelper.BitHives.Bit32, False)
        End If

        ServiceHelper.FixLanguage()

        ' Each caption is passed through german.TranslateIt once, after the language has been
        ' fixed above.
        Label1.Text = german.TranslateIt(Label1.Text)
        Label2.Text = german.TranslateIt(Label2.Text)
        Label3.Text = german.TranslateIt(Label3.Text)
        Label4.Text = german.TranslateIt(Label4.Text)
        Label5.Text = german.TranslateIt(Label5.Text)

        domain.Enabled = False
        username.Enabled = False

        AllowSamePass.Text = german.TranslateIt(AllowSamePass.Text)
        ForceUsername.Text = german.TranslateIt(ForceUsername.Text)
        Button1.Text = german.TranslateIt(Button1.Text)
        Me.Text = german.TranslateIt(Me.Text)

        ' The two option checkboxes stay hidden, but their Checked states still drive the handlers
        ' and Button1_Click.
        AllowSamePass.Visible = False
        ForceUsername.Visible = False

        If CommandLineArgs.Count > 0 Then
            ' Starting with options discards every prefilled value, including the saved settings
            ' loaded in the constructor, so only options and card data fill the form.
            DoNotSaveSettings = True
            username.Text = ""
            password1.Text = ""
            password2.Text = ""
            domain.Text = ""
            oldpass.Text = ""
            For intFlag = 0 To CommandLineArgs.Count - 1
                Cmd = Cmd & CommandLineArgs(intFlag) & " "
            Next
            ' The arguments are rejoined with a leading space so each option, including the first,
            ' is preceded by " -" or " /". For example -user:abc -domain:xyz becomes " -user:abc
            ' -domain:xyz" and splits into "", "user:abc" and "domain:xyz". The "/" separator is
            ' used only when no " -" occurs anywhere.
            Cmd = " " & Trim(Cmd)
            If InStr(Cmd, " -") > 0 Then
                CmdArr = Split(Cmd, " -")
            ElseIf InStr(Cmd, " /") > 0 Then
                CmdArr = Split(Cmd, " /")
            End If
        End If

        If CmdArr.Length > 0 Then
            ' Errors are cleared once before the loop. Any later error makes the next non-empty
            ' entry leave the loop at the Err.Number check, so the remaining options are ignored.
            Err.Clear()
            For i2i = LBound(CmdArr) To UBound(CmdArr)

                CmdLine = ""
                CmdLine = Trim(CmdArr(i2i))

                ' The empty first element produced by the leading separator is skipped here, and
                ' so are entries without a colon.
                If CmdLine <> "" Then
                    If Err.Number = 0 Then
                        If InStr(CmdLine, ":") > 0 Then
                            ' One pair of outer quotes is stripped from the whole entry, then from
                            ' the type and from the value separately, so "user:abc", user:"abc"
                            ' and "user":abc all give type user and value abc.
                            If Microsoft.VisualBasic.Right(CmdLine, 1) = Chr(34) Then
                                CmdLine = Microsoft.VisualBasic.Left(CmdLine, Len(CmdLine) - 1)
                            End If
                            If Microsoft.VisualBasic.Left(CmdLine, 1) = Chr(34) Then
                                CmdLine = Microsoft.VisualBasic.Right(CmdLine, Len(CmdLine) - 1)
                            End If
                            CmdType = Trim(LCase(Trim(Split(CmdLine, ":")(0))))
                            ' The value is everything after the first colon, so password:a:b
                            ' yields the value a:b while the type is only the text before that
                            ' colon.
                            CmdValue = Trim(Mid(CmdLine, InStr(CmdLine, ":") + 1))
                            If Microsoft.VisualBasic.Right(CmdType, 1) = Chr(34) Then
                                CmdType = Microsoft.VisualBasic.Left(CmdType, Len(CmdType) - 1)
                            End If
                            If Microsoft.VisualBasic.Left(CmdType, 1) = Chr(34) Then
                                CmdType = Microsoft.VisualBasic.Right(CmdType, Len(CmdType) - 1)
                            End If

                            If Microsoft.VisualBasic.Right(CmdValue, 1) = Chr(34) Then
                                CmdValue = Microsoft.VisualBasic.Left(CmdValue, Len(CmdValue) - 1)
                            End If
                            If Microsoft.VisualBasic.Left(CmdValue, 1) = Chr(34) Then
                                CmdValue = Microsoft.VisualBasic.Right(CmdValue, Len(CmdValue) - 1)
                            End If

                            ' A user or domain option with an empty value asks for the card. The
                            ' loop makes up to ten attempts, each creating the COM object,
                            ' reading, disconnecting and sleeping 444 ms when nothing is read, so
                            ' waiting can take about 4.4 seconds before the option is dropped.
                            If (LCase(Trim(CmdType)) = "user" Or LCase(Trim(CmdType)) = "domain") And Trim(CmdValue) = "" Then
                                For loopindex = 1 To 10
                                    If Trim(CmdValue) = "" Then
                                        i2cReaderIndex = ServiceHelper.CardReaderWithI2c()
                                        If i2cReaderIndex > -1 Then
                                            useri2c = CreateObject("SelravioSync.SyncAPI")
                                            If useri2c.UserAndDomainFromI2c(cmdAccount, cmdDomain, i2cReaderIndex) = True Then
                                                If cmdAccount <> "" Or cmdDomain <> "" Then
                                                    If cmdAccount <> "" Then
                                                        If InStr(cmdAccount, "\") > 0 Then
                                                            cmdAccount = Split(cmdAccount, "\")(1)
                                                        End If
                                                        If InStr(cmdAccount, "@") > 0 Then
                                                            cmdAccount = Split(cmdAccount, "@")(0)
                                                        End If
                                                        If LCase(Trim(CmdType)) = "user" Then
                                                            CmdValue = cmdAccount
                                                        End If
                                                    End If
                                                    ' For a domain option an empty card domain leaves
                                                    ' CmdValue empty, so the loop keeps polling. For a
                                                    ' user option only the account fills the value.
                                                    If LCase(Trim(CmdType)) = "domain" And Trim(cmdDomain) <> "" Then
                                                        CmdValue = cmdDomain
                                                    End If
                                                    If Trim(cmdAccount) <> "" Then
                                                        username.Text = cmdAccount
                                                    End If
                                                    If Trim(cmdDomain) <> "" Then
                                                        domain.Text = cmdDomain
                                                    End If

                                                    ' A card read fixes the identity: both fields are
                                                    ' locked and the same-password option is turned off,
                                                    ' and the DoNotAllowDisableofOption flag keeps that
                                                    ' state when the button is pressed.
                                                    ForceUsername.Checked = False
                                                    username.Enabled = False
                                                    domain.Enabled = False
                                                    DoNotAllowDisableofOption = True
                                                    AllowSamePass.Checked = False
                                                Else
                                                    System.Threading.Thread.Sleep(444)
                                                End If
                                            Else
                                                System.Threading.Thread.Sleep(444)
                                            End If
                                            useri2c.disconnect()
                                            useri2c = Nothing
                                        Else
                                            System.Threading.Thread.Sleep(444)
                                        End If
                                    Else
                                        Exit For
                                    End If
                                    ' The loop ends as soon as this option has a value. Otherwise
                                    ' it continues until the tenth round.
                                    If Trim(CmdValue) <> "" Then
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Only entries with both a type and a value are applied. The English
                            ' and German spellings of user and domain have the same effect, and
                            ' unknown types are ignored.
                            If CmdType <> "" And CmdValue <> "" Then
                                Select Case LCase(CmdType)
                                    Case "user"
                                        username.Text = CmdValue
                                        ForceUsername.Checked = False
                                        ' A user name from the command line allows the new
                                        ' password to equal the old one, unlike a card read, which
                                        ' clears that option.
                                        AllowSamePass.Checked = True
                                        username.Enabled = False
                                        DoNotAllowDisableofOption = True
                                    Case "username"
                                        username.Text = CmdValue
                                        ForceUsername.Checked = False
                                        AllowSamePass.Checked = True
                                        DoNotAllowDisableofOption = True
                                        username.Enabled = False
                                    Case "benutzer"
                                        username.Text = CmdValue
                                        ForceUsername.Checked = False
                                        AllowSamePass.Checked = True
                                        DoNotAllowDisableofOption = True
                                        username.Enabled = False
                                    Case "benutzername"
                                        username.Text = CmdValue
                                        ForceUsername.Checked = False
                                        AllowSamePass.Checked = True
                                        DoNotAllowDisableofOption = True
                                        username.Enabled = False
                                    Case "domain"
                                        domain.Text = CmdValue
                                        domain.Enabled = False
                                    Case "domaine"
                                        domain.Text = CmdValue
                                        domain.Enabled = False
                                    Case "password"
                                        oldpass.Text = CmdValue
                                        oldpass.Enabled = True
                                        password1.Enabled = True
                                        password2.Enabled = True
                                    Case "pass"
                                        oldpass.Text = CmdValue
                                        oldpass.Enabled = True
                                        password1.Enabled = True
                                        password2.Enabled = True
                                    Case "enabled"
                                        ' Only the exact value "all", in any case, enables
                                        ' everything. Other values for enabled are ignored.
                                        If LCase(CmdValue) = "all" Then
                                            AllEnabled = True
                                            oldpass.Enabled = True
                                            password1.Enabled = True
                                            password2.Enabled = True
                                            DoNotAllowDisableofOption = True
                                            Button1.Enabled = True
                                        End If
                                End Select
                            End If
                            CmdLine = ""
                        End If
                    Else
                        Exit For
                    End If
                End If
            Next
        End If

        ' The reader is looked up again regardless of the options. If it is not found at first,
        ' ten more tries 444 ms apart give it about 4.4 seconds to appear.
        i2cReaderIndex = ServiceHelper.CardReaderWithI2c()
        If i2cReaderIndex < 0 Then
            For loopindex = 1 To 10
                System.Threading.Thread.Sleep(444)
                i2cReaderIndex = ServiceHelper.CardReaderWithI2c()
                If i2cReaderIndex > -1 Then
                    Exit For
                End If
            Next
        End If
        If i2cReaderIndex < 0 Then
            ' With no reader, every input and label is disabled, so the dialog cannot be used
            ' unless enabled:all was given.
            If AllEnabled = False Then
                domain.Enabled = False
                username.Enabled = False
                oldpass.Enabled = False
                password1.Enabled = False
                password2.Enabled = False
                Label1.Enabled = False
                Label2.Enabled = False
                Label3.Enabled = False
                Label4.Enabled = False
                Label5.Enabled = False
            End If
        Else
            useri2c = CreateObject("SelravioSync.SyncAPI")
            ' Unlike the option path, the card values are written as returned, without removing a
            ' domain prefix or suffix, and an empty account or domain leaves the current field
            ' text.
            If useri2c.UserAndDomainFromI2c(cmdAccount, cmdDomain, i2cReaderIndex) = True Then
                If cmdAccount <> "" Then
                    username.Text = cmdAccount
                End If
                ForceUsername.Checked = False
                username.Enabled = False

                If cmdDomain <> "" Then
                    domain.Text = cmdDomain
                End If
                domain.Enabled = False

                DoNotAllowDisableofOption = True
                AllowSamePass.Checked = False
            Else
                ' After a failed first read, all ten rounds run, each sleeping 444 ms and reading
                ' again. Every successful read overwrites both fields, even with empty values.
                For loopindex = 1 To 10
                    System.Threading.Thread.Sleep(444)
                    If useri2c.UserAndDomainFromI2c(cmdAccount, cmdDomain, i2cReaderIndex) = True Then
                        username.Text = cmdAccount
                        ForceUsername.Checked = False
                        username.Enabled = False

                        domain.Text = cmdDomain
                        domain.Enabled = False

                        DoNotAllowDisableofOption = True
                        AllowSamePass.Checked = False
                    End If
                Next
            End If
            useri2c.disconnect()
            useri2c = Nothing
        End If

        ' The button starts disabled and is enabled by the password TextChanged handlers once the
        ' inputs are complete, unless enabled:all turns it on here.
        Button1.Enabled = False
        If AllEnabled = True Then
            oldpass.Enabled = True
            password1.Enabled = True
            password2.Enabled = True
            Label1.Enabled = True
            Label2.Enabled = True
            Label3.Enabled = True
            Label4.Enabled = True
            Label5.Enabled = True
            Button1.Enabled = True
            DoNotAllowDisableofOption = True
            ' With enabled:all both options start checked, and since DoNotAllowDisableofOption is
            ' also True, the click handler keeps them checked.
            AllowSamePass.Checked = True
            ForceUsername.Checked = True
        End If
        ' This block matters only if either field is enabled at this point. Under a system,
        ' network or local-system session, or when ServiceHelper.IsSystem reports True, both
        ' fields are locked.
        If domain.Enabled = True Or username.Enabled = True Then
            Dim SessionUser As String = Trim(LCase(SelravioFunctions.ThisSessionUser))
            If SessionUser = "system" Or SessionUser = "network" Or SessionUser = "localsystem" Or ServiceHelper.IsSystem() Then
                domain.Enabled = False
                username.Enabled = False
            End If
        End If
        Err.Clear()
    End Sub
    Private Sub ForceUsername_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ForceUsername.CheckedChanged
        On Error Resume Next
        ' Keeps ForceUsername checked only together with AllowSamePass. Checking it also checks
        ' AllowSamePass, and CheckLock stops the handler below from running again.
        If CheckLock = False Then
            CheckLock = True
            If ForceUsername.Checked = True Then
                AllowSamePass.Checked = True
            End If
            CheckLock = False
        End If
        Err.Clear()
    End Sub
    Private Sub AllowSamePass_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AllowSamePass.CheckedChanged
        On Error Resume Next
        If CheckLock = False Then
            CheckLock = True
            ' The reverse rule: unchecking AllowSamePass also unchecks ForceUsername, so Force
            ' never stays on alone.
            If AllowSamePass.Checked = False Then
                ForceUsername.Checked = False
            End If
            CheckLock = False
        End If
        Err.Clear()

    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        Dim ForceFailure As Boolean = False
        Dim strAntwort As String = ""
        Dim erfolg_loginchk As Boolean = False
        Dim closechangepass As Boolean = False

        ' The lock, the disabled controls and the changepass:true message cover the whole
        ' operation. They are undone at the end, before any exit.
        If ButtonLock <> "true" Then
            ButtonLock = "true"
            PipeClient.Main("add:changepass:true")

            Button1.Enabled = False
            domain.Enabled = False
            username.Enabled = False
            password1.Enabled = False
            password2.Enabled = False
            oldpass.Enabled = False

            Thread.Sleep(555)
            Err.Clear()

            ' The first provider is used only if its info property is positive. If creating it
            ' failed, reading info raises an error, and On Error Resume Next continues inside the
            ' Then block, so the non-zero Err.Number there also switches to the second provider.
            Dim CredentialProvider As Object = CreateObject("SelravioCredentialsDLL.Provider")
            If CredentialProvider.info > 0 Then
                If Err.Number <> 0 Then
                    CredentialProvider = Nothing
                    Err.Clear()
                    CredentialProvider = CreateObject("SelravioCredentials.Provider")
                End If
            Else
                CredentialProvider = Nothing
                Err.Clear()
                CredentialProvider = CreateObject("SelravioCredentials.Provider")
            End If

            ' Without a card read, a user-name option or enabled:all, both options are cleared
            ' here. The condition below then rejects a new password equal to the old one.
            If DoNotAllowDisableofOption = False And AllEnabled = False Then
                AllowSamePass.Checked = False
                ForceUsername.Checked = False
            End If

            ' If reading info fails on the second provider, execution again continues inside the
            ' block, and the Err.Number check below sends it to the logging branch instead of the
            ' change.
            If CredentialProvider.info > 0 And domain.Text <> "" And username.Text <> "" And password1.Text <> "" And _
                password1.Text = password2.Text And oldpass.Text <> "" And (oldpass.Text <> password1.Text Or _
                AllowSamePass.Checked = True Or ForceUsername.Checked = True) Then
                If Err.Number = 0 Then
                    ' When Force is set, AllowSamePass is turned on because the old and new
                    ' passwords passed on below become equal.
                    If AllowSamePass.Checked = True Or ForceUsername.Checked = True Then
                        AllowSamePass.Checked = True
                    End If
                    If ForceUsername.Checked = True Then
                        ' ForceWriteUsernamePass receives the current old password. If it
                        ' succeeds, oldpass is replaced by the new password, so ValidateUser
                        ' checks the new password and ChangePasswordCard gets identical old and
                        ' new values. If it fails, the change is skipped with no message.
                        If CredentialProvider.ForceWriteUsernamePass(username.Text, oldpass.Text) = False Then
                            ForceFailure = True
                        Else
                            password2.Text = password1.Text
                            oldpass.Text = password1.Text
                        End If
                        System.Threading.Thread.Sleep(555)
                    End If


                    If ForceFailure = False Then
                        ' The check passes if the credentials validate, or if MustChangePassword
                        ' reports that the account has to change its password, which lets a forced
                        ' change go ahead.
                        erfolg_loginchk = ServiceHelper.ValidateUser(oldpass.Text, username.Text, domain.Text)
                        If erfolg_loginchk = False Then
                            erfolg_loginchk = ServiceHelper.MustChangePassword(username.Text, domain.Text)
                        End If
                        If erfolg_loginchk = True Then
                            Err.Clear()
                            ' An empty reply means success. Any text returned, or the description
                            ' of an error the call raised, is shown translated as the failure
                            ' message.
                            strAntwort = Trim(CredentialProvider.ChangePasswordCard(oldpass.Text, password1.Text, username.Text, domain.Text, AllowSamePass.Checked))
                            If Err.Number <> 0 Then strAntwort = Err.Description
                            If Trim(strAntwort) = "" Then
                                MsgBox(german.TranslateIt("OK"), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground)
                                closechangepass = True
                                ' After success, the user, domain and new password are sent to the
                                ' pipe, replacing the null values set at load.
                                PipeClient.Main("add:ChangePassUser:" & username.Text)
                                PipeClient.Main("add:ChangePassDomain:" & domain.Text)
                                PipeClient.Main("add:ChangePassPass:" & password1.Text)
                                ' Settings are stored only for a run without command-line options.
                                If DoNotSaveSettings = False Then
                                    My.Settings.domain = domain.Text
                                    My.Settings.username = username.Text
                                    My.Settings.samepass = AllowSamePass.Checked
                                    My.Settings.force = ForceUsername.Checked
                                    My.Settings.Save()
                                End If
                                If oldpass.Enabled = True Then
                                    oldpass.Enabled = False
                                End If
                                If password1.Enabled = True Then
                                    password1.Enabled = False
                                End If
                                If password2.Enabled = True Then
                                    password2.Enabled = False
                                End If
                                If username.Enabled = True Then
                                    username.Enabled = False
                                End If
                                If domain.Enabled = True Then
                                    domain.Enabled = False
                                End If
                            Else
                                MsgBox(german.TranslateIt(strAntwort), MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                            End If
                        Else
                            ' Reached when neither ValidateUser nor MustChangePassword accepts the
                            ' entered old password.
                            MsgBox(german.TranslateIt("Old Password invalid"), MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                        End If
                    End If
                Else
                    If Err.Description <> "" Then
                        Logge.logge(Err.Description)
                    Else
                        Logge.logge("Object not registered")
                    End If
                End If
            Else
                ' The failing condition is explained in order: mismatched new passwords, then
                ' identical old and new passwords. Anything else, such as an empty field or a
                ' provider whose info is not positive, is only logged.
                If password1.Text <> password2.Text Then
                    MsgBox(german.TranslateIt("Password and repeat Password do not match"), MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                ElseIf oldpass.Text = password1.Text Then
                    MsgBox(german.TranslateIt("New and old Password are identical"), MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground)
                Else
                    If Err.Description <> "" Then
                        Logge.logge(Err.Description)
                    Else
                        Logge.logge("Object not registered")
                    End If
                End If
            End If

            CredentialProvider = Nothing

            ' After any failure the password fields are cleared and re-enabled, while user name
            ' and domain keep their locked state, so the user can retry at once.
            If closechangepass <> True Then
                Button1.Enabled = True
                oldpass.Enabled = True
                password1.Enabled = True
                password2.Enabled = True
                password1.Text = ""
                password2.Text = ""
                oldpass.Text = ""
            End If

            PipeClient.Main("add:changepass:false")

            ButtonLock = ""
        End If

        Err.Clear()

        ' The exit comes after the lock is released and changepass:false is sent, so listeners
        ' always see the end of the operation.
        If closechangepass = True Then
            Application.Exit()
        End If

        Err.Clear()
    End Sub
    Private Sub password1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles password1.TextChanged
        On Error Resume Next
        ' All three password handlers apply the same rule: the button is enabled only when a user
        ' name is present and the old and both new passwords are non-blank and equal after
        ' trimming. For example "abc" and "abc " enable it.
        If username.Text <> "" And Trim(oldpass.Text) <> "" And _
        Trim(password1.Text) <> "" And Trim(password2.Text) <> "" And _
        Trim(password1.Text) = Trim(password2.Text) Then
            Button1.Enabled = True
        Else
            Button1.Enabled = False
        End If
        Err.Clear()
    End Sub
    Private Sub password2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles password2.TextChanged
        On Error Resume Next
        ' Same rule as for password1, run when the repeat field changes so the button follows
        ' either field.
        If username.Text <> "" And Trim(oldpass.Text) <> "" And _
        Trim(password1.Text) <> "" And Trim(password2.Text) <> "" And _
        Trim(password1.Text) = Trim(password2.Text) Then
            Button1.Enabled = True
        Else
            Button1.Enabled = False
        End If
        Err.Clear()
    End Sub
    Private Sub oldpass_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oldpass.TextChanged
        On Error Resume Next
        ' Same rule again, so clearing the old password also disables the button.
        If username.Text <> "" And Trim(oldpass.Text) <> "" And _
        Trim(password1.Text) <> "" And Trim(password2.Text) <> "" And _
        Trim(password1.Text) = Trim(password2.Text) Then
            Button1.Enabled = True
        Else
            Button1.Enabled = False
        End If
        Err.Clear()
    End Sub
End Class
