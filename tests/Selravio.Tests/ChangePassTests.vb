' Drives the ChangePass form against a directory file written for each test and named by
' SELRAVIO_DIRECTORY, with cards placed by InsertCard. Each test checks the outcome in the
' directory, in the card's card.ini and in values the service returns over PipeClient.
' NewDirectory sets the variable before OpenForm builds the form. OpenForm gives the form its
' command line through the non-public CommandLineArgs field before Show, and Change fills the
' three password boxes, clicks Button1 and returns the message boxes shown as title|text pairs.
Imports System.Reflection
Imports System.Xml.Linq
Imports Selravio.Library.Helpers

Public Class ChangePassTests

    ''' <summary>A directory holding bob in CORP with password Bob#1.</summary>
    Private Function NewDirectory() As String
        Dim file As String = IO.Path.Combine(NewFolder(), "directory.xml")
        IO.File.WriteAllText(file, "<directory defaultNamingContext=""DC=corp,DC=example"" dnsHostName=""dc1"" netBIOSName=""CORP"" usn=""1"">" &
            "<object dn=""CN=bob,CN=Users,DC=corp,DC=example"" class=""user"" usn=""1"" whenChanged=""2026-01-01T00:00:00"">" &
            "<property name=""sAMAccountName""><value>bob</value></property><property name=""userPassword""><value>Bob#1</value></property></object></directory>")
        ' Set for the whole process, so it stays in place for later tests until one of them sets
        ' it again.
        Environment.SetEnvironmentVariable("SELRAVIO_DIRECTORY", file)
        Return file
    End Function

    Private Function OpenForm(ParamArray args() As String) As ChangePass.ChangePass
        Assert.True(ServiceStarted)
        NewDataFolder()
        Dim f As New ChangePass.ChangePass
        GetType(ChangePass.ChangePass).GetField("CommandLineArgs", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, New ObjectModel.ReadOnlyCollection(Of String)(args))
        f.Show()
        ' Lets queued window messages run so the form has finished showing before its controls are
        ' read.
        Application.DoEvents()
        Return f
    End Function

    Private Function Change(ByVal f As ChangePass.ChangePass, ByVal old As String, ByVal new1 As String, ByVal new2 As String) As List(Of String)
        f.oldpass.Text = old : f.password1.Text = new1 : f.password2.Text = new2
        Return MessageBoxes(Sub() f.Button1.PerformClick())
    End Function

    <Fact>
    Public Sub ChangeWithTheI2cCardChangesThePasswordInDomainCardAndService()
        Dim dir = NewDirectory()
        ' The card's Secret matches bob's password in the file, and its User and Domain are what
        ' the form is expected to show and lock.
        Dim cards = InsertCard(0, "Serial=1;Type=i2c;ID=04AB;User=bob;Domain=CORP;Secret=Bob#1")
        Using f = OpenForm()
            Assert.Equal("bob", f.username.Text)
            Assert.Equal("CORP", f.domain.Text)
            Assert.False(f.username.Enabled Or f.domain.Enabled)
            Assert.Equal({"ChangePass|OK"}, Change(f, "Bob#1", "Bob#2", "Bob#2"))
        End Using
        Assert.True(Selravio.Library.ServiceHelper.ValidateUser("Bob#2", "bob", "CORP"))
        Assert.False(Selravio.Library.ServiceHelper.ValidateUser("Bob#1", "bob", "CORP"))
        Assert.Contains("Secret=Bob#2", IO.File.ReadAllText(IO.Path.Combine(cards, "reader0", "card.ini")))
        Assert.Equal("bob", Selravio.Library.PipeClient.Main("get:ChangePassUser"))
        Assert.Equal("CORP", Selravio.Library.PipeClient.Main("get:ChangePassDomain"))
        Assert.Equal("Bob#2", Selravio.Library.PipeClient.Main("get:ChangePassPass"))
        Assert.Equal("false", Selravio.Library.PipeClient.Main("get:changepass"))
        ' This card has no User or Domain, yet bob and CORP must still appear in the next form, so
        ' they no longer come from the card alone.
        InsertCard(0, "Serial=2")
        Using f = OpenForm()
            Assert.Equal("bob", f.username.Text)
            Assert.Equal("CORP", f.domain.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChangeSaysWhyWhenTheOldPasswordIsWrongOrTheNewOneIsTheSame()
        Dim dir = NewDirectory()
        InsertCard(0, "Serial=1;Type=i2c;ID=04AB;User=bob;Domain=CORP;Secret=Bob#1")
        Using f = OpenForm()
            Assert.Equal({"ChangePass|Old Password invalid"}, Change(f, "wrong", "Bob#2", "Bob#2"))
            ' A rejected old password empties all three boxes.
            Assert.Equal("", f.oldpass.Text & f.password1.Text & f.password2.Text)
            Assert.Equal({"ChangePass|New and old Password are identical"}, Change(f, "Bob#1", "Bob#1", "Bob#1"))
        End Using
        ' Neither failed attempt changed the directory password.
        Assert.True(Selravio.Library.ServiceHelper.ValidateUser("Bob#1", "bob", "CORP"))
    End Sub

    <Fact>
    Public Sub ArgumentsFillTheFieldsAndEnabledAllUnlocksThemInGerman()
        NewDirectory()
        InsertCard(0, "Serial=2")
        RegistryRW_STR("HKLM\Software\Selravio\PDF\language") = "de"
        Try
            Using f = OpenForm("-user:bob", "-domain:CORP", "-enabled:all")
                Assert.Equal("bob", f.username.Text)
                Assert.Equal("CORP", f.domain.Text)
                Assert.True(f.oldpass.Enabled And f.password1.Enabled And f.password2.Enabled And f.Button1.Enabled)
                Assert.True(f.AllowSamePass.Checked And f.ForceUsername.Checked)
                Assert.Equal("Domäne:", f.Label1.Text)
            End Using
        Finally
            ' Reset in Finally at both hives so a failed assertion cannot leave German text for
            ' later tests.
            RegistryRW_STR("HKLM\Software\Selravio\PDF\language") = ""
            RegistryRW_STR("HKCU\Software\Selravio\PDF\language") = ""
        End Try
        Using f = OpenForm("-user:bob")
            ' With -user alone every field stays locked, unlike the -enabled:all run above.
            Assert.False(f.oldpass.Enabled Or f.password1.Enabled Or f.password2.Enabled Or f.Button1.Enabled Or f.username.Enabled Or f.domain.Enabled)
        End Using
        ' Checks that a hyphen inside a value does not cut it short.
        Using f = OpenForm("-user:jean-luc", "-password:Bob-1")
            Assert.Equal("jean-luc", f.username.Text)
            Assert.Equal("Bob-1", f.oldpass.Text)
        End Using
    End Sub

End Class
