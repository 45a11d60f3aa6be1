' Part of the directory stand-in (see Directory.vb): an object of the directory by its LDAP path
' ("LDAP://server/CN=x,DC=corp,DC=example" or "LDAP://RootDSE"), bound with the given account's
' credentials or, without them, as the current user. Property changes are kept until
' CommitChanges writes them and counts the change in uSNChanged.
Imports System.Runtime.InteropServices

''' <summary>
''' DirectoryEntry loads the directory through Bind whenever a member needs the data, fills its
''' PropertyCollection once from the loaded file, and PropertyValueCollection edits record property
''' names in Changed for CommitChanges to write; the enum carries the same values as the .NET
''' AuthenticationTypes.
''' </summary>
Public Enum AuthenticationTypes
    None = 0
    Secure = 1
    Encryption = 2
    SecureSocketsLayer = 2
    ReadonlyServer = 4
    Anonymous = 16
    FastBind = 32
    Signing = 64
    Sealing = 128
    Delegation = 256
    ServerBind = 512
End Enum

''' <summary>The large integer that uSNChanged reads as.</summary>
Public Class LargeInteger
    Public HighPart As Integer
    Public LowPart As Integer
End Class

Public Class DirectoryEntry
    Implements IDisposable

    Private ReadOnly _dn As String
    Private ReadOnly _class As String
    Private ReadOnly _user As String
    Private ReadOnly _password As String
    Private _isNew As Boolean
    Private _properties As PropertyCollection
    Friend ReadOnly Changed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Property AuthenticationType As AuthenticationTypes

    Public Sub New(ByVal path As String)
        Me.New(path, Nothing, Nothing, AuthenticationTypes.Secure)
    End Sub

    Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String)
        Me.New(path, username, password, AuthenticationTypes.Secure)
    End Sub

    Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String, ByVal authenticationType As AuthenticationTypes)
        Dim dn As String = If(path, "")
        If dn.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase) Then dn = dn.Substring(7)
        If dn.Contains("/") Then dn = dn.Substring(dn.IndexOf("/"c) + 1)
        _dn = dn
        _user = username
        _password = password
        Me.AuthenticationType = authenticationType
    End Sub

    Private Sub New(ByVal dn As String, ByVal objectClass As String, ByVal parent As DirectoryEntry)
        Me.New(dn, parent._user, parent._password, parent.AuthenticationType)
        _class = objectClass
        _isNew = True
    End Sub

    Private ReadOnly Property IsRootDSE As Boolean
        Get
            Return String.Equals(_dn, "RootDSE", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>Loads the directory, checking the credentials and, unless it is new, that the object is there.</summary>
    Friend Function Bind(Optional ByVal mustExist As Boolean = True) As XDocument
        Dim doc As XDocument = DirectoryFile.Load()
        If _user <> "" AndAlso DirectoryFile.Account(doc, _user, _password) Is Nothing Then Throw New COMException("Logon failure: unknown user name or bad password.")
        If mustExist AndAlso Not IsRootDSE AndAlso Not _isNew AndAlso DirectoryFile.Find(doc, _dn) Is Nothing Then Throw New COMException("There is no such object on the server.")
        Return doc
    End Function

    Public ReadOnly Property Path As String
        Get
            Return "LDAP://" & _dn
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Bind()
            Return _dn.Split(","c)(0)
        End Get
    End Property

    Public ReadOnly Property Children As DirectoryEntries
        Get
            Return New DirectoryEntries(Me)
        End Get
    End Property

    Public ReadOnly Property Properties As PropertyCollection
        Get
            If _properties Is Nothing Then
                Dim doc As XDocument = Bind()
                _properties = New PropertyCollection(Me)
                If IsRootDSE Then
                    For Each a As XAttribute In doc.Root.Attributes()
                        _properties.Item(a.Name.LocalName).Values.Add(a.Value)
                    Next
                ElseIf Not _isNew Then
                    Dim o As XElement = DirectoryFile.Find(doc, _dn)
                    For Each p As XElement In o.Elements("property")
                        _properties.Item(p.@name).Values.AddRange(DirectoryFile.Values(o, p.@name))
                    Next
                End If
                Changed.Clear()
            End If
            Return _properties
        End Get
    End Property

    Public Function InvokeGet(ByVal propertyName As String) As Object
        Dim doc As XDocument = Bind()
        Dim o As XElement = DirectoryFile.Find(doc, _dn)
        If String.Equals(propertyName, "uSNChanged", StringComparison.OrdinalIgnoreCase) Then
            Dim usn As Long = CLng(o.@usn)
            Return New LargeInteger With {.HighPart = CInt(usn >> 32), .LowPart = CInt(usn And &HFFFFFFFFL)}
        End If
        If String.Equals(propertyName, "whenChanged", StringComparison.OrdinalIgnoreCase) Then Return Date.Parse(o.@whenChanged, Globalization.CultureInfo.InvariantCulture)
        Dim values As List(Of Object) = Properties.Item(propertyName).Values
        If values.Count = 0 Then Throw New COMException("The directory property cannot be found in the cache.")
        If values.Count = 1 Then Return values(0)
        Return values.ToArray()
    End Function

    Public Sub InvokeSet(ByVal propertyName As String, ByVal ParamArray args() As Object)
        Properties.Item(propertyName).Value = Nothing
        Properties.Item(propertyName).AddRange(args)
    End Sub

    ''' <summary>ChangePassword(old, new): the account's password, when the old one is right.</summary>
    Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
        ' Only ChangePassword is handled here; any other name throws NotSupportedException, where
        ' the real Invoke calls the named ADSI method on the object.
        If Not String.Equals(methodName, "ChangePassword", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException(methodName)
        If CStr(Properties.Item("userPassword").Value) <> CStr(args(0)) Then Throw New COMException("The specified network password is not correct.")
        Properties.Item("userPassword").Value = CStr(args(1))
        Properties.Item("pwdLastSet").Value = Date.UtcNow.Ticks.ToString()
        CommitChanges()
        Return Nothing
    End Function

    ''' <summary>Writes a new object or the changed properties, counting the change.</summary>
    Public Sub CommitChanges()
        Dim doc As XDocument = Bind()
        If IsRootDSE OrElse (Not _isNew AndAlso Changed.Count = 0) Then Exit Sub
        Dim o As XElement = DirectoryFile.Find(doc, _dn)
        If _isNew Then
            If o IsNot Nothing Then Throw New COMException("The object already exists.")
            o = <object dn=<%= _dn %> class=<%= _class %>/>
            doc.Root.Add(o)
        End If
        For Each name As String In Changed
            o.Elements("property").Where(Function(p) String.Equals(CStr(p.@name), name, StringComparison.OrdinalIgnoreCase)).Remove()
            o.Add(<property name=<%= name %>><%= Properties.Item(name).Values.Select(Function(v) DirectoryFile.ToXml(v)) %></property>)
        Next
        DirectoryFile.Touch(doc, o)
        DirectoryFile.Save(doc)
        _isNew = False
        Changed.Clear()
    End Sub

    Public ReadOnly Property ObjectSecurity As ActiveDirectorySecurity
        Get
            Bind()
            Return New ActiveDirectorySecurity()
        End Get
    End Property

    ''' <summary>
    ''' Close and Dispose do nothing in this stub; the real ones release the bound native object.
    ''' </summary>
    Public Sub Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Friend Function NewChild(ByVal name As String, ByVal objectClass As String) As DirectoryEntry
        Dim doc As XDocument = Bind()
        ' This stub already throws at Add when the object exists, where the real class reports
        ' that only when the new entry is committed.
        If DirectoryFile.Find(doc, name & "," & _dn) IsNot Nothing Then Throw New COMException("The object already exists.")
        Return New DirectoryEntry(name & "," & _dn, objectClass, Me)
    End Function

    Friend Sub RemoveChild(ByVal child As DirectoryEntry)
        Dim doc As XDocument = Bind()
        Dim o As XElement = DirectoryFile.Find(doc, child._dn)
        If o Is Nothing Then Throw New COMException("There is no such object on the server.")
        o.Remove()
        DirectoryFile.Touch(doc, Nothing)
        DirectoryFile.Save(doc)
    End Sub

End Class

Public Class DirectoryEntries
    Private ReadOnly _parent As DirectoryEntry

    Friend Sub New(ByVal parent As DirectoryEntry)
        _parent = parent
    End Sub

    Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
        Return _parent.NewChild(name, schemaClassName)
    End Function

    Public Sub Remove(ByVal entry As DirectoryEntry)
        _parent.RemoveChild(entry)
    End Sub
End Class

Public Class PropertyCollection
    Private ReadOnly _entry As DirectoryEntry
    Private ReadOnly _items As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal entry As DirectoryEntry)
        _entry = entry
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
        Get
            If Not _items.ContainsKey(propertyName) Then _items(propertyName) = New PropertyValueCollection(_entry, propertyName)
            Return _items(propertyName)
        End Get
    End Property
End Class

Public Class PropertyValueCollection
    Private ReadOnly _entry As DirectoryEntry
    Private ReadOnly _name As String
    Friend ReadOnly Values As New List(Of Object)

    Friend Sub New(ByVal entry As DirectoryEntry, ByVal name As String)
        _entry = entry
        _name = name
    End Sub

    Public Property Value As Object
        Get
            If Values.Count = 0 Then Return Nothing
            If Values.Count = 1 Then Return Values(0)
            Return Values.ToArray()
        End Get
        Set(ByVal v As Object)
            Values.Clear()
            If v IsNot Nothing Then Values.Add(v)
            _entry.Changed.Add(_name)
        End Set
    End Property

    Public Function Add(ByVal v As Object) As Integer
        Values.Add(v)
        _entry.Changed.Add(_name)
        Return Values.Count - 1
    End Function

    Public Sub AddRange(ByVal v() As Object)
        Values.AddRange(v)
        _entry.Changed.Add(_name)
    End Sub
End Class
