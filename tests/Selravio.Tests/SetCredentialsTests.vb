' Tests drive the credentials form through its controls and check the results through the provider
' COM object, the registry and the mapping INI file. Each test first places a card with
' certificates in a new folder. It then opens the form, with or without command-line switches, and
' types into the password boxes or checks list lines. Tests that change shared registry values
' reset them in Finally blocks, so later tests start from empty values.
Imports System.Reflection
Imports SmartLogin_SetCredentials
Imports Selravio.Library.Helpers

Public Class SetCredentialsTests

    ''' <summary>A card in reader 0 holding two certificates of alice in CORP.</summary>
    Private Function CardWithTwoCertificates() As String
        Dim cards = InsertCard(0, "Serial=20001")
        ' The tests below expect card index 0 to be this certificate and index 1 the mail one.
        MakeCertificate(IO.Path.Combine(cards, "reader0", "a-logon.cer"), "/DC=CORP/CN=alice")
        MakeCertificate(IO.Path.Combine(cards, "reader0", "b-mail.cer"), "/DC=CORP/CN=alice mail")
        Return cards
    End Function

    Private Function OpenForm(ParamArray args() As String) As SetCredentials
        Dim f As New SetCredentials
        ' The exe name goes first so the switches sit where a real command line would put them.
        ' With no args, CommandLine keeps the form's own value.
        If args.Length > 0 Then GetType(SetCredentials).GetField("CommandLine", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, {"SmartLoginSetCredentials.exe"}.Concat(args).ToArray())
        f.Show()
        ' Lets pending Load and Shown handlers run before the caller asserts anything.
        Application.DoEvents()
        Return f
    End Function

    <Fact>
    Public Sub OpensWithTheSignedInUserLockedAndTheSwitchEUnlocksBoth()
        CardWithTwoCertificates()
        Using f = OpenForm()
            Assert.Equal(Environment.UserName, f.usern.Text)
            Assert.Equal("", f.domain.Text)
            ' Without a switch, the account is fixed to the signed-in user and cannot be edited.
            Assert.False(f.usern.Enabled Or f.domain.Enabled)
        End Using
        ' The switch must be accepted bare, with a slash or a dash, and in either case.
        For Each arg In {"e", "/e", "-E"}
            Using f = OpenForm(arg)
                Assert.Equal("", f.usern.Text)
                Assert.True(f.usern.Enabled And f.domain.Enabled)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ListsTheCardsCertificatesAndThePasswordsGateListAndButton()
        CardWithTwoCertificates()
        Using f = OpenForm()
            Dim card = CreateObject("SelravioCredentials.Provider")
            Dim first = card.cert(0)
            Assert.Equal(2, f.certlist.Items.Count)
            ' Each line is the list index and ")", then the CN, expiry date, serial number and
            ' thumbprint, joined by commas.
            Assert.Equal("0) alice," & CStr(first.ValidToDate) & "," & first.serialnumber & "," & first.Thumbprint, f.certlist.Items(0))
            Assert.StartsWith("1) alice mail,", CStr(f.certlist.Items(1)))
            Assert.False(f.certlist.Enabled Or f.OK.Enabled Or f.pass2.Enabled)
            f.pass1.Text = "pw"
            Assert.True(f.pass2.Enabled)
            ' The list stays locked until the second box matches the first.
            Assert.False(f.certlist.Enabled)
            f.pass2.Text = "pw"
            Assert.True(f.certlist.Enabled)
            Assert.False(f.OK.Enabled)
            f.certlist.SetItemChecked(0, True)
            Assert.True(f.OK.Enabled)
            f.pass2.Text = "px"
            Assert.False(f.certlist.Enabled Or f.OK.Enabled)
            f.pass2.Text = "" : f.pass1.Text = ""
            ' Matching empty passwords still keep the list and OK locked.
            Assert.False(f.certlist.Enabled Or f.OK.Enabled)
            f.pass1.Text = "pw" : f.pass2.Text = "pw"
            Assert.True(f.OK.Enabled)
            f.pass1.Text = "" : f.pass2.Text = ""
            Assert.False(f.certlist.Enabled Or f.OK.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SetCredentialsStoresThePasswordPerCheckedCertificateAndClearsTheOldMapping()
        CardWithTwoCertificates()
        NewDataFolder()
        Dim user = Environment.UserName
        Dim mapping = IO.Path.Combine(NewFolder(), "UserPass.ini")
        ' The Generic section and the user's section hold values that must be removed, plus one
        ' unrelated value that must survive.
        IO.File.WriteAllText(mapping, "[Generic]" & vbLf & "uSNChanged=7" & vbLf & "LastSync=1" & vbLf & "[" & user & "]" & vbLf & "PKCS11_last=old" & vbLf & "PKLib=lib" & vbLf & "Other=kept" & vbLf)
        RegistryRW_STR("HKLM\Software\Selravio\UserPassMapping") = mapping
        RegistryRW_STR("HKLM\Software\Selravio\PKCS11Lib") = "x"
        RegistryRW_STR("HKCU\Software\Selravio\PKCS11Lib") = "y"
        Try
            Using f = OpenForm()
                f.pass1.Text = "Secret1" : f.pass2.Text = "Secret1"
                f.certlist.SetItemChecked(1, True)
                f.OK.PerformClick()
            End Using
        Finally
            ' Cleared even on failure, so later tests do not write into this temporary file.
            RegistryRW_STR("HKLM\Software\Selravio\UserPassMapping") = ""
        End Try
        Dim card = CreateObject("SelravioCredentials.Provider")
        Dim cert = card.cert(1)
        ' The stored key joins the container name, the provider name, the thumbprint and the hex
        ' public key with "@|@".
        Dim key = cert.UniqueContainerName & "@|@Selravio Cryptographic Provider@|@" & cert.Thumbprint & "@|@" & card.Base2HEX(cert.publickey.EncodedKey.Value)
        Assert.Equal("Secret1", card.UserPassword(user, key))
        ' The unchecked certificate 0 gets no password, so only checked lines are stored.
        Assert.Equal("", card.UserPassword(user, Replace(key, cert.Thumbprint, card.cert(0).Thumbprint)))
        Assert.Equal("", RegistryRW_STR("HKLM\Software\Selravio\PKCS11Lib"))
        Assert.Equal("", RegistryRW_STR("HKCU\Software\Selravio\PKCS11Lib"))
        Dim ini As New Selravio.Library.INIDatei(mapping)
        Assert.Equal("none", ini.WertLesen(user, "PKCS11_last", "none"))
        Assert.Equal("none", ini.WertLesen(user, "PKLib", "none"))
        Assert.Equal("none", ini.WertLesen("Generic", "uSNChanged", "none"))
        ' Only the listed keys are removed; the rest of the user's section stays.
        Assert.Equal("kept", ini.WertLesen(user, "Other", "none"))
    End Sub

    <Fact>
    Public Sub ACertificateWithoutANameIsNotListedAndTheLinesStillStoreForTheirOwnCertificates()
        Dim cards = InsertCard(0, "Serial=20002")
        MakeCertificate(IO.Path.Combine(cards, "reader0", "a-unnamed.cer"), "/")
        MakeCertificate(IO.Path.Combine(cards, "reader0", "b-logon.cer"), "/DC=CORP/CN=alice")
        Using f = OpenForm()
            ' The subject "/" has no name, so only the second certificate makes a line.
            Assert.Equal(1, f.certlist.Items.Count)
            f.pass1.Text = "Secret2" : f.pass2.Text = "Secret2"
            f.certlist.SetItemChecked(0, True)
            f.OK.PerformClick()
        End Using
        Dim card = CreateObject("SelravioCredentials.Provider")
        Dim cert = card.cert(1)
        Dim key = cert.UniqueContainerName & "@|@Selravio Cryptographic Provider@|@" & cert.Thumbprint & "@|@" & card.Base2HEX(cert.publickey.EncodedKey.Value)
        Assert.Equal("Secret2", card.UserPassword(Environment.UserName, key))
    End Sub

    <Fact>
    Public Sub ImportLicenseCountsNoLicenceAndKeepsTheToolsEntries()
        CardWithTwoCertificates()
        Using f = OpenForm()
            Dim boxes = MessageBoxes(Sub() f.ImportLicenseToolStripMenuItem.PerformClick())
            ' Captured as caption and text joined by "|".
            Assert.Contains("Selravio|Total Licenses: 0", boxes)
            ' The click must not hide either Tools menu entry.
            Assert.True(f.ImportLicenseToolStripMenuItem.Available And f.BlogToolStripMenuItem.Available)
        End Using
    End Sub

    <Fact>
    Public Sub TheWindowTitleFollowsTheUsersLanguage()
        CardWithTwoCertificates()
        ' The language value is read from the user's hive when the form loads.
        RegistryRW_STR("HKCU\Software\Selravio\PDF\language") = "de"
        Try
            Using f = OpenForm()
                Assert.Equal("Selravio Smart Login Anmeldedaten setzen", f.Text)
            End Using
        Finally
            RegistryRW_STR("HKCU\Software\Selravio\PDF\language") = ""
        End Try
    End Sub

End Class
