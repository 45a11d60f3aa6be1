' Tests the RalroLia admin form and the ADSIEdit.ADSIEditor behind it against a directory file
' holding the domain, its configuration and schema containers, and the account admin. The
' ForceCreate registry value decides whether the Schema tab appears, and it is written before each
' form or editor is made. CreateSchema enters admin's credentials on Settings and runs Create
' Schema. The data, INI and ProgID tests depend on the partition, the SoftToken container and the
' schema objects it builds.
Imports System.Xml.Linq
Imports RalroLia
Imports Selravio.Library.Helpers

Public Class RalroLiaTests

    ''' <summary>A new directory file with the naming context, its schema and configuration and the account admin.</summary>
    Private Function NewDirectory() As String
        Dim file As String = IO.Path.Combine(NewFolder(), "directory.xml")
        ' The root's attributes are what RootDSE answers, so defaultNamingContext and
        ' schemaNamingContext here decide where the editor creates its objects.
        IO.File.WriteAllText(file, "<directory defaultNamingContext=""DC=corp,DC=example"" dnsHostName=""dc1"" schemaNamingContext=""CN=Schema,CN=Configuration,DC=corp,DC=example"" netBIOSName=""CORP"" usn=""1"">" &
            "<object dn=""DC=corp,DC=example"" class=""domainDNS"" usn=""1"" whenChanged=""2026-01-01T00:00:00""/>" &
            "<object dn=""CN=Configuration,DC=corp,DC=example"" class=""configuration"" usn=""1"" whenChanged=""2026-01-01T00:00:00""/>" &
            "<object dn=""CN=Schema,CN=Configuration,DC=corp,DC=example"" class=""dMD"" usn=""1"" whenChanged=""2026-01-01T00:00:00""/>" &
            "<object dn=""CN=admin,DC=corp,DC=example"" class=""user"" usn=""1"" whenChanged=""2026-01-01T00:00:00"">" &
            "<property name=""sAMAccountName""><value>admin</value></property><property name=""userPassword""><value>Admin#1</value></property></object></directory>")
        Environment.SetEnvironmentVariable("SELRAVIO_DIRECTORY", file)
        Return file
    End Function

    Private Function OpenForm(ByVal forceCreate As String) As Form1
        ' Written before the form is built, so each OpenForm call gets the tabs for its own value.
        RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate") = forceCreate
        Dim f As New Form1
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Clicks a button on its tab, which shows the tab first as a user would.</summary>
    Private Sub Click(ByVal f As Form1, ByVal b As Button)
        Dim page As Control = b.Parent
        ' Climbs the parents to the enclosing tab; a button outside any TabPage reaches Nothing
        ' and throws.
        Do Until TypeOf page Is TabPage
            page = page.Parent
        Loop
        f.TabControl1.SelectedTab = DirectCast(page, TabPage)
        Application.DoEvents()
        b.PerformClick()
    End Sub

    ''' <summary>Create Schema with the admin's credentials typed on Settings; answers the log lines.</summary>
    Private Function CreateSchema(ByVal f As Form1) As String
        f.user.Text = "admin" : f.pass1.Text = "Admin#1" : f.pass2.Text = "Admin#1"
        Click(f, f.Button5)
        Return f.dtext.Text
    End Function

    <Fact>
    Public Sub TheSchemaTabShowsOnlyWithForceCreate()
        NewDirectory()
        Using f = OpenForm("")
            ' Without ForceCreate only these three tabs appear, in this order.
            Assert.Equal({"Test", "Settings", "AD INI Files"}, f.TabControl1.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        End Using
        Using f = OpenForm("1")
            Assert.Equal(4, f.TabControl1.TabPages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CreateSchemaBuildsEachObjectOnce()
        Dim file = NewDirectory()
        Using f = OpenForm("1")
            Dim expected = "AD Application Partition created or exists" & vbCrLf & "SoftToken Object created or exists" & vbCrLf &
                "Schema Attribute created or exists" & vbCrLf & "Schema Class created or exists" & vbCrLf & "Config Object created or exists" & vbCrLf
            Assert.Equal(expected, CreateSchema(f))
            Dim count = XDocument.Load(file).Root.Elements("object").Count()
            ' A second run reports the same lines and adds no objects, so each step finds what the
            ' first run made.
            Assert.Equal(expected, CreateSchema(f))
            Assert.Equal(count, XDocument.Load(file).Root.Elements("object").Count())
        End Using
        Dim dns = XDocument.Load(file).Root.Elements("object").Select(Function(o) o.Attribute("dn").Value).ToList()
        Assert.Contains("DC=SelravioPartition,DC=corp,DC=example", dns)
        Assert.Contains("OU=SoftToken,DC=SelravioPartition,DC=corp,DC=example", dns)
        Assert.Contains("CN=Selravio-Smartlogin-BLOB,CN=Schema,CN=Configuration,DC=corp,DC=example", dns)
        Assert.Contains("CN=Selravio-Smartlogin-Container,CN=Schema,CN=Configuration,DC=corp,DC=example", dns)
        Assert.Contains("CN=Configuration,DC=SelravioPartition,DC=corp,DC=example", dns)
    End Sub

    <Fact>
    Public Sub TheSchemaClassIsAnsweredWhenCreatedAndWhenItExists()
        NewDirectory()
        RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate") = "1"
        For i As Integer = 1 To 2
            ' Both rounds give CN=Selravio-Smartlogin-Container: the first creates the class, the
            ' second finds it, and the directory's Name is the first part of the DN.
            Assert.Equal("CN=Selravio-Smartlogin-Container", New ADSIEdit.ADSIEditor().AD_Class(ADSIEdit.ADSIEditor.SelravioSchemaClass.CredentialSoftToken).Name)
        Next
    End Sub

    <Fact>
    Public Sub SettingsSaveStoresTheCredentialsEncryptedForEveryEditor()
        NewDirectory()
        Using f = OpenForm("")
            f.user.Text = "admin" : f.pass1.Text = "Admin#1" : f.pass2.Text = "Admin#2"
            ' Save stays disabled while the two passwords differ.
            Assert.False(f.Button1.Enabled)
            f.pass2.Text = "Admin#1"
            Click(f, f.Button1)
        End Using
        ' Both stored halves are checked, so neither the account nor the password appears in plain
        ' text.
        Dim stored = RegistryRW_STR("HKLM\Software\Selravio\AD\Securet1") & RegistryRW_STR("HKLM\Software\Selravio\AD\Securet2")
        Assert.DoesNotContain("admin", stored)
        Assert.DoesNotContain("Admin#1", stored)
        ' A separately built editor reads the saved account back as admin, so the values are
        ' decoded outside the form.
        Assert.Equal("admin", New ADSIEdit.ADSIEditor().User)
    End Sub

    <Fact>
    Public Sub TheTestTabSavesAndLoadsAValueById()
        NewDirectory()
        Using f = OpenForm("1")
            CreateSchema(f)
            f.IDtext.Text = "abc" : f.TextValue.Text = "hello"
            Click(f, f.savedata)
        End Using
        ' A second form without ForceCreate loads the value, so it was kept in the directory, not
        ' in the first form.
        Using f = OpenForm("")
            f.IDtext.Text = "abc"
            Click(f, f.loaddata)
            Assert.Equal("hello", f.TextValue.Text)
            ' TextValue is cleared first so the earlier hello cannot pass for a result of the
            ' unknown id.
            f.IDtext.Text = "never" : f.TextValue.Text = ""
            Click(f, f.loaddata)
            Assert.Equal("", f.TextValue.Text)
        End Using
    End Sub

    <Fact>
    Public Sub IniFilesUploadAndDownloadByName()
        NewDirectory()
        Dim source = IO.Path.Combine(NewFolder(), "app.ini")
        ' Non-ASCII text checks that the INI content survives upload and download unchanged.
        IO.File.WriteAllText(source, "[Main]" & vbLf & "Key=Grüße" & vbLf)
        Dim target = IO.Path.Combine(NewFolder(), "app.ini")
        Using f = OpenForm("1")
            CreateSchema(f)
            f.inifile.Text = source.Replace("/", "\")
            ' hashbox takes the file name without folder or extension, and that name is the key
            ' for upload and download.
            Assert.Equal("app", f.hashbox.Text)
            Click(f, f.Button3)
            f.inifile.Text = target.Replace("/", "\")
            Assert.Equal({"OK|OK"}, MessageBoxes(Sub() Click(f, f.Button4)))
            f.inifile.Text = IO.Path.Combine(NewFolder(), "other.ini").Replace("/", "\")
            ' No INI named other was uploaded, so this download fails.
            Assert.Equal({"NOT OK|NOT OK"}, MessageBoxes(Sub() Click(f, f.Button4)))
        End Using
        Dim ini As New Selravio.Library.INIDatei(target)
        Assert.Equal("Grüße", ini.WertLesen("Main", "Key", ""))
        ' The downloaded file gains a Generic section with Sync=1 and a nonzero uSNChanged.
        Assert.Equal("1", ini.WertLesen("Generic", "Sync", ""))
        Assert.NotEqual("0", ini.WertLesen("Generic", "uSNChanged", "0"))
    End Sub

    <Fact>
    Public Sub AnotherProgramReachesTheEditorByItsProgId()
        NewDirectory()
        Using f = OpenForm("1")
            CreateSchema(f)
        End Using
        ' Cleared before the COM editor is made, so it works from the schema built above.
        RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate") = ""
        Dim editor = CreateObject("ADSIEdit.ADSIEditor")
        Dim current = IO.Path.Combine(NewFolder(), "current.cer")
        MakeCertificate(current, "/CN=current")
        Dim expired As Boolean
        ' expired is passed by reference through late binding and comes back True for the expired
        ' test certificate.
        Assert.True(editor.IsCertificateRevoked(IO.File.ReadAllBytes(IO.Path.Combine(AppContext.BaseDirectory, "data", "expired.cer")), False, False, False, expired))
        Assert.True(expired)
        Assert.False(editor.IsCertificateRevoked(IO.File.ReadAllBytes(current)))
        Dim ini = IO.Path.Combine(NewFolder(), "shared.ini")
        IO.File.WriteAllText(ini, "[A]" & vbLf & "B=C" & vbLf)
        editor.IniFile = ini.Replace("/", "\")
        ' Setting IniFile stores the file under its base name, shared, which the indexed read then
        ' returns.
        Assert.Contains("B=C", CStr(editor.IniFile("shared")))
        Assert.NotEqual("0", CStr(editor.SoftToken_uSNChanged("shared")))
        ' The change time must be later than every whenChanged written into the fixture.
        Assert.True(CDate(editor.SoftTokenChanged("shared")) > #1/1/2026#)
    End Sub

End Class
