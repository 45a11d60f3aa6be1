' Stand-in for the card provider, the maker's device driver and COM server that can't be had
' here. CreateObject finds it through its ProgIds SelravioCredentials.Provider and
' SelravioCredentialsDLL.Provider. The readers are the folders reader0, reader1, ... in the folder
' that the environment variable SELRAVIO_CARDS names; a card is a file card.ini in a reader's
' folder, with lines Key=Value: Serial, User, Domain, Secret and PIN (an i2c card also Type=i2c
' and its ID). Changing a password changes it in the domain through System.DirectoryServices. A PKI card's certificates
' are the .cer files beside it (the first one is its default certificate), and the passwords stored
' for its keys go into store.ini there. The licence part stands in for the licence server and
' always refuses: no licence is counted and none is imported.
Imports System.Security.Cryptography.X509Certificates

<ProgId("SelravioCredentials.Provider")>
Public Class Provider

    Public UseSerialNumberOnly As Boolean = False

    Public ReadOnly Property info() As Integer
        Get
            Return 1
        End Get
    End Property

    Public EnumAllCertificates As String = "true"
    Public ListONLYHardwaretoken As Boolean = False

    Public Sub disconnect()
    End Sub

    Public Sub disableMonitoring()
    End Sub

    Public ReadOnly Property LicensedHighestCount() As Long
        Get
            Return 0
        End Get
    End Property

    Public Function ImportLicense(ByVal license As String) As Boolean
        Return False
    End Function

    ''' <summary>The readers: the folders reader0, reader1, ... in $SELRAVIO_CARDS, in order.</summary>
    Protected Shared Function ReaderFolders() As List(Of String)
        Dim found As New List(Of String)
        Dim folder As String = Environment.GetEnvironmentVariable("SELRAVIO_CARDS")
        Do While folder <> "" AndAlso IO.Directory.Exists(IO.Path.Combine(folder, "reader" & found.Count))
            found.Add(IO.Path.Combine(folder, "reader" & found.Count))
        Loop
        Return found
    End Function

    ''' <summary>The card files of the readers that hold a card, in reader order.</summary>
    Protected Shared Function CardFiles() As List(Of String)
        Return ReaderFolders().Select(Function(r) IO.Path.Combine(r, "card.ini")).Where(Function(f) IO.File.Exists(f)).ToList()
    End Function

    Protected Shared Function ReadCard(ByVal file As String) As Dictionary(Of String, String)
        Dim card As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line As String In IO.File.ReadAllLines(file)
            Dim i As Integer = line.IndexOf("="c)
            If i > 0 Then card(line.Substring(0, i).Trim()) = line.Substring(i + 1)
        Next
        Return card
    End Function

    Protected Shared Sub WriteCard(ByVal file As String, ByVal card As Dictionary(Of String, String))
        IO.File.WriteAllLines(file, card.Select(Function(kv) kv.Key & "=" & kv.Value).ToArray())
    End Sub

    Protected Shared Function Value(ByVal card As Dictionary(Of String, String), ByVal key As String) As String
        If card.ContainsKey(key) Then Return card(key)
        Return ""
    End Function

    ''' <summary>The first card present that holds this user and domain (blank matches any).</summary>
    Protected Shared Function FindCard(ByVal user As String, ByVal domain As String) As String
        For Each f As String In CardFiles()
            Dim card = ReadCard(f)
            If (user = "" OrElse String.Equals(Value(card, "User"), user, StringComparison.OrdinalIgnoreCase)) AndAlso
               (domain = "" OrElse String.Equals(Value(card, "Domain"), domain, StringComparison.OrdinalIgnoreCase)) Then Return f
        Next
        Return ""
    End Function

    ''' <summary>The certificates on the cards present (or on the card in one reader), in reader order.</summary>
    Protected Shared Function Certificates(Optional ByVal reader As Integer = -1) As List(Of Certificate)
        Dim found As New List(Of Certificate)
        For Each f As String In CardFiles()
            Dim folder As String = IO.Path.GetDirectoryName(f)
            If reader >= 0 AndAlso IO.Path.GetFileName(folder) <> "reader" & reader Then Continue For
            For Each c As String In IO.Directory.GetFiles(folder, "*.cer").OrderBy(Function(n) n)
                found.Add(New Certificate(New X509Certificate2(c), folder))
            Next
        Next
        Return found
    End Function

    Public ReadOnly Property CertificateCount() As Integer
        Get
            Return Certificates().Count
        End Get
    End Property

    Public ReadOnly Property cert(ByVal index As Integer) As Object
        Get
            Return Certificates()(index)
        End Get
    End Property

    Private Shared Function ByHash(ByVal hash As String) As Certificate
        Return Certificates().FirstOrDefault(Function(c) String.Equals(c.Thumbprint, Replace(hash, " ", ""), StringComparison.OrdinalIgnoreCase))
    End Function

    Public ReadOnly Property ProviderName(ByVal hash As String) As String
        Get
            Dim c As Certificate = ByHash(hash)
            Return If(c Is Nothing, "", c.PrivateKey.ProviderName)
        End Get
    End Property

    Public ReadOnly Property UniqueContainerName(ByVal hash As String) As String
        Get
            Dim c As Certificate = ByHash(hash)
            Return If(c Is Nothing, "", c.UniqueContainerName)
        End Get
    End Property

    ''' <summary>"DOMAIN\user" of the default certificate: its subject's CN and first DC.</summary>
    Public ReadOnly Property UserOfDefaultCertificate(ByVal pin As String, Optional ByVal reader As Integer = -1) As String
        Get
            Dim c As Certificate = Certificates(reader).FirstOrDefault()
            If c Is Nothing Then Return ""
            Dim domain As String = c.X509.Subject.Split(","c).Select(Function(p) p.Trim()).Where(Function(p) p.StartsWith("DC=")).Select(Function(p) p.Substring(3)).FirstOrDefault()
            Dim user As String = c.X509.GetNameInfo(X509NameType.SimpleName, False)
            Return If(domain = "", user, domain & "\" & user)
        End Get
    End Property

    ''' <summary>The password stored for a user and key ("container@|@provider@|@thumbprint@|@publickey") on the card that holds the key.</summary>
    Public Property UserPassword(ByVal user As String, ByVal keyInfo As String) As String
        Get
            Dim c As Certificate = ByHash(Split(keyInfo, "@|@")(2))
            If c Is Nothing OrElse Not IO.File.Exists(c.Store) Then Return ""
            Return Value(ReadCard(c.Store), user & "|" & keyInfo)
        End Get
        Set(ByVal password As String)
            Dim c As Certificate = ByHash(Split(keyInfo, "@|@")(2))
            If c Is Nothing Then Throw New InvalidOperationException("No card holds the key " & keyInfo)
            Dim store = If(IO.File.Exists(c.Store), ReadCard(c.Store), New Dictionary(Of String, String))
            store(user & "|" & keyInfo) = password
            WriteCard(c.Store, store)
        End Set
    End Property

    Public Function Base2HEX(ByVal base64 As String) As String
        Return ba2hex(Convert.FromBase64String(base64))
    End Function

    Public Function ba2hex(ByVal bytes As Byte()) As String
        Return String.Concat(bytes.Select(Function(b) b.ToString("X2")))
    End Function

    ''' <summary>How many readers there are: the folders reader0, reader1, ...</summary>
    Public ReadOnly Property ReaderCount() As Integer
        Get
            Return ReaderFolders().Count
        End Get
    End Property

    ''' <summary>The card in a reader, Nothing for none.</summary>
    Friend Shared Function CardIn(ByVal reader As Integer) As String
        Return CardFiles().FirstOrDefault(Function(f) IO.Path.GetFileName(IO.Path.GetDirectoryName(f)) = "reader" & reader)
    End Function

    ''' <summary>The ID of the i2c card (Type=i2c, ID=...) in a reader; "" for none.</summary>
    Public ReadOnly Property SmartCardNumber(ByVal reader As Integer) As String
        Get
            Dim f As String = CardIn(reader)
            If f Is Nothing Then Return ""
            Dim card = ReadCard(f)
            If Value(card, "Type") <> "i2c" Then Return ""
            Return Value(card, "ID")
        End Get
    End Property

    ''' <summary>The ID (UCN) of the PKI card (one with certificates) in a reader: its Serial; "" for none.</summary>
    Public ReadOnly Property UCN(ByVal reader As Integer) As String
        Get
            If Certificates(reader).Count = 0 Then Return ""
            Return Value(ReadCard(CardIn(reader)), "Serial")
        End Get
    End Property

    ''' <summary>Writes user and password onto the i2c card present.</summary>
    Public Function ForceWriteUsernamePass(ByVal user As String, ByVal password As String) As Boolean
        Dim f As String = CardFiles().FirstOrDefault(Function(c) Value(ReadCard(c), "Type") = "i2c")
        If f Is Nothing Then Return False
        Dim card = ReadCard(f)
        card("User") = user
        card("Secret") = password
        WriteCard(f, card)
        Return True
    End Function

    ''' <summary>
    ''' Changes the account's password in the domain and on the user's card; "" when it did, else
    ''' the reason.
    ''' </summary>
    Public Function ChangePasswordCard(ByVal oldPassword As String, ByVal newPassword As String, ByVal user As String, ByVal domain As String, ByVal samePass As Boolean) As String
        If Not samePass AndAlso oldPassword = newPassword Then Return "New and old Password are identical"
        Try
            Dim context As String = New DirectoryServices.DirectoryEntry("LDAP://" & domain & "/RootDSE").Properties("defaultNamingContext").Value
            Dim account As New DirectoryServices.DirectoryEntry("LDAP://" & domain & "/CN=" & user & ",CN=Users," & context, domain & "\" & user, oldPassword)
            account.Invoke("ChangePassword", oldPassword, newPassword)
        Catch
            Return "Password could not be changed"
        End Try
        Dim f As String = FindCard(user, domain)
        If f <> "" Then
            Dim card = ReadCard(f)
            card("Secret") = newPassword
            WriteCard(f, card)
        End If
        Return ""
    End Function

    Public ReadOnly Property CardSerialNumbers() As String()
        Get
            Return CardFiles().Select(Function(f) Value(ReadCard(f), "Serial")).ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Reading opens the card with the PIN and answers "DOMAIN\user|secret" ("emptypass" when the
    ''' PIN doesn't open it or no such card is present); writing stores the secret under the PIN.
    ''' </summary>
    Public Property SerialCredentials(ByVal user As String, ByVal domain As String, ByVal pin As String) As String
        Get
            Dim f As String = FindCard(user, domain)
            If f = "" Then Return "emptypass"
            Dim card = ReadCard(f)
            If Value(card, "PIN") <> pin Then Return "emptypass"
            Dim account As String = Value(card, "User")
            If Value(card, "Domain") <> "" Then account = Value(card, "Domain") & "\" & account
            Return account & "|" & Value(card, "Secret")
        End Get
        Set(ByVal secret As String)
            Dim f As String = FindCard(user, domain)
            If f = "" Then Throw New InvalidOperationException("No card for " & user)
            Dim card = ReadCard(f)
            card("PIN") = pin
            card("Secret") = secret
            WriteCard(f, card)
        End Set
    End Property

End Class

<ProgId("SelravioCredentialsDLL.Provider")>
Public Class ProviderDLL
    Inherits Provider
End Class
