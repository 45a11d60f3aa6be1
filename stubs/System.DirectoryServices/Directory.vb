' Stand-in for Active Directory and Windows' ADSI layer behind System.DirectoryServices, which
' can't be had here (Mono's own System.DirectoryServices throws NotImplementedException in
' InvokeGet, InvokeSet and ObjectSecurity). The directory is the XML file that the environment
' variable SELRAVIO_DIRECTORY names: a <directory> root with the attributes defaultNamingContext,
' dnsHostName, schemaNamingContext, netBIOSName and usn (the counter of changes), holding one
' <object dn="..." class="..." usn="..." whenChanged="..."> per object with its
' <property name="..."><value type="string|int|bool|bytes">...</value></property> lines. An
' account is an object of class user with sAMAccountName and userPassword.

''' <summary>Reads and writes the directory file.</summary>
Friend Module DirectoryFile

    Friend Function Load() As XDocument
        Dim file As String = Environment.GetEnvironmentVariable("SELRAVIO_DIRECTORY")
        If file = "" OrElse Not IO.File.Exists(file) Then Throw New Runtime.InteropServices.COMException("The server is not operational.")
        Return XDocument.Load(file)
    End Function

    Friend Sub Save(ByVal doc As XDocument)
        doc.Save(Environment.GetEnvironmentVariable("SELRAVIO_DIRECTORY"))
    End Sub

    ''' <summary>Counts a change: the directory's usn grows and the changed object takes it, with the time.</summary>
    Friend Sub Touch(ByVal doc As XDocument, ByVal o As XElement)
        Dim usn As Long = CLng(If(doc.Root.@usn, "0")) + 1
        doc.Root.@usn = CStr(usn)
        If o Is Nothing Then Exit Sub
        o.@usn = CStr(usn)
        o.@whenChanged = Date.UtcNow.ToString("s")
    End Sub

    Friend Function Find(ByVal doc As XDocument, ByVal dn As String) As XElement
        Return doc.Root.Elements("object").FirstOrDefault(Function(o) String.Equals(CStr(o.@dn), dn, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The account of a user name ("user", "DOMAIN\user" or "user@domain") with this password, or Nothing.</summary>
    Friend Function Account(ByVal doc As XDocument, ByVal user As String, ByVal password As String) As XElement
        Dim name As String = user
        If name.Contains("\") Then
            If Not String.Equals(name.Split("\"c)(0), CStr(doc.Root.@netBIOSName), StringComparison.OrdinalIgnoreCase) Then Return Nothing
            name = name.Split("\"c)(1)
        End If
        name = name.Split("@"c)(0)
        Return doc.Root.Elements("object").FirstOrDefault(Function(o) o.@class = "user" AndAlso
            String.Equals(Values(o, "sAMAccountName").FirstOrDefault(), name, StringComparison.OrdinalIgnoreCase) AndAlso
            Values(o, "userPassword").FirstOrDefault() = password)
    End Function

    Friend Function Values(ByVal o As XElement, ByVal name As String) As List(Of Object)
        Dim p = o.Elements("property").FirstOrDefault(Function(e) String.Equals(CStr(e.@name), name, StringComparison.OrdinalIgnoreCase))
        If p Is Nothing Then Return New List(Of Object)
        Return p.Elements("value").Select(Function(v) FromXml(v)).ToList()
    End Function

    Private Function FromXml(ByVal v As XElement) As Object
        Select Case CStr(v.@type)
            Case "int" : Return Integer.Parse(v.Value)
            Case "bool" : Return Boolean.Parse(v.Value)
            Case "bytes" : Return Convert.FromBase64String(v.Value)
            Case Else : Return v.Value
        End Select
    End Function

    Friend Function ToXml(ByVal value As Object) As XElement
        If TypeOf value Is Byte() Then Return <value type="bytes"><%= Convert.ToBase64String(DirectCast(value, Byte())) %></value>
        If TypeOf value Is Integer Then Return <value type="int"><%= value.ToString() %></value>
        If TypeOf value Is Boolean Then Return <value type="bool"><%= value.ToString() %></value>
        Return <value type="string"><%= CStr(value) %></value>
    End Function

End Module
