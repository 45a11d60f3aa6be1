' Stand-in for the card provider, the maker's device driver and COM server that can't be had
' here. CreateObject finds it through its ProgIds SelravioCredentials.Provider and
' SelravioCredentialsDLL.Provider. The readers are the folders reader0, reader1, ... in the folder
' that the environment variable SELRAVIO_CARDS names; a card is a file card.ini in a reader's
' folder, with lines Key=Value: Serial, User, Domain, Secret and PIN.

<ProgId("SelravioCredentials.Provider")>
Public Class Provider

    Public UseSerialNumberOnly As Boolean = False

    Public ReadOnly Property info() As Integer
        Get
            Return 1
        End Get
    End Property

    Public Sub disconnect()
    End Sub

    ''' <summary>The reader folders that hold a card, in reader order.</summary>
    Protected Shared Function CardFiles() As List(Of String)
        Dim found As New List(Of String)
        Dim folder As String = Environment.GetEnvironmentVariable("SELRAVIO_CARDS")
        If folder = "" OrElse Not IO.Directory.Exists(folder) Then Return found
        Dim i As Integer = 0
        Do While IO.Directory.Exists(IO.Path.Combine(folder, "reader" & i))
            Dim f As String = IO.Path.Combine(folder, "reader" & i, "card.ini")
            If IO.File.Exists(f) Then found.Add(f)
            i += 1
        Loop
        Return found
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
