' Stores per-token byte blobs in Active Directory, each as an attribute of an entry at
' CN=<token>,OU=SoftToken,<partition>,<domain naming context>. When asked to, it creates the
' schema, the application partition, the container and the entries. The SoftToken property is the
' core: getter and setter bind the token entry and record its uSNChanged in LastLoadUSN or
' LastSaveUSN. The setter falls back to SoftTokenObject for the container, which falls back to
' SelravioPartition and then CreateApplicationPartition. Credentials come from constructor or call
' arguments, or from registry values decrypted by ReadUserNameAndPassword, and server and naming
' context come from GetRootDSE. Every member runs under On Error Resume Next, so failures end as
' empty arrays, zero, False or Nothing rather than exceptions.
Option Explicit On
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Text


Namespace ADSIEdit
''' <summary>
''' The three GUIDs given to ComClass repeat ClassId, InterfaceId and EventsId below, so the
''' registration and the constants have to be changed together.
''' </summary>
<ComClass("E553F751-C75D-49ca-953F-8FB5A09A9D64", "F0E0B466-4E63-4711-9933-B6DABE739B14", "156EC561-C379-4e18-A917-1E68CA78A5AC")> _
Public Class ADSIEditor
    Implements iADSIEditor

    Public Const ClassId As String = "E553F751-C75D-49ca-953F-8FB5A09A9D64"
    Public Const InterfaceId As String = "F0E0B466-4E63-4711-9933-B6DABE739B14"
    Public Const EventsId As String = "156EC561-C379-4e18-A917-1E68CA78A5AC"
    Public Const ProgId As String = "ADSIEdit.ADSIEditor"
    'helper constants:
    Private Const DS_INSTANCETYPE_NC_IS_WRITEABLE As Integer = 4

    ''' <summary>
    ''' Default passphrase: its MD5 hash, from Crypto.GenerateMD5Hash, is the key material for the
    ''' registry credentials whenever a caller passes no passphrase of its own.
    ''' </summary>
    Private Const ClearPass As String = "18149.39302.11463616.2376609!£$%^&*()_"
    Private Const PartitionName As String = "SelravioPartition"
    ''' <summary>
    ''' Base OID for the schema extension: AD_Class appends .1.4 for the token class and
    ''' AD_Attribute appends .2.2 for the blob attribute, so the two must not collide under this
    ''' root.
    ''' </summary>
    Private Const Selravio_OID As String = "1.2.840.113556.1.8000.2554.34571.55765.54980.18149.39302.11463616.2376609"
    ''' <summary>
    ''' Used both as the classSchema name that AD_Class creates and as the object class of every
    ''' token entry that the SoftToken setter adds, so the two uses must match.
    ''' </summary>
    Private Const TokenClass As String = "Selravio-Smartlogin-Container"
    ''' <summary>
    ''' Name of the attribute that holds each token's bytes; it is also the attributeSchema name in
    ''' AD_Attribute and the single mayContain entry of the token class.
    ''' </summary>
    Private Const TokenValue As String = "Selravio-Smartlogin-BLOB"

    ''' <summary>
    ''' When True, SoftTokenObject, ConfigurationObject, AD_Class and AD_Attribute act as if
    ''' DoCreate had been passed; the SoftToken accessors only get this through their call to
    ''' SoftTokenObject.
    ''' </summary>
    Public CreationMode As Boolean = False

    ''' <summary>
    ''' Credential pair shared by every directory call on this instance; any member that receives
    ''' both a user name and a password overwrites it, so later calls reuse the last full pair
    ''' passed.
    ''' </summary>
    Private _user As String = ""
    Private _pass As String = ""

    Public Property User() As String
        Get
            ' A blank or whitespace-only user triggers a registry read with the default
            ' passphrase; that read only fills the fields while _user or _pass is still empty.
            If Trim(_user) = "" Then ReadUserNameAndPassword(ClearPass)
            Return _user
        End Get
        Set(ByVal Value As String)
            _user = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only, so the class never hands the password back to a caller.
    ''' </summary>
    Public WriteOnly Property pass() As String
        Set(ByVal Value As String)
            _pass = Value
        End Set
    End Property

    ''' <summary>
    ''' Server and naming context are filled once by GetRootDSE, from the registry cache or from
    ''' RootDSE, and then reused to build every LDAP path in the class.
    ''' </summary>
    Private _defaultNamingContext As String = ""
    Private _ADServer As String = ""
    Private _PartitionExists As Boolean = False
    ''' <summary>
    ''' Partition entry cached by ConfigurationObject; it is fetched only while this field is still
    ''' Nothing.
    ''' </summary>
    Private _SelravioPartition As DirectoryEntry = Nothing
    ''' <summary>
    ''' uSNChanged of the token entry after the last SoftToken set; SoftTokenSTR zeroes it before
    ''' saving and treats a non-zero value afterwards as a completed save.
    ''' </summary>
    Public LastSaveUSN As ULong = 0
    ''' <summary>
    ''' uSNChanged recorded by the last successful SoftToken get; a failed read leaves the previous
    ''' value in place.
    ''' </summary>
    Public LastLoadUSN As ULong = 0

    ''' <summary>
    ''' Set by SoftTokenObject right after it creates the OU; the SoftToken setter resets it before
    ''' asking for the OU and reads it afterwards to learn whether the container is new.
    ''' </summary>
    Private SofttokenJustCreated As Boolean = False

    Public Sub New(ByVal ADUsername As String, ByVal ADPassword As String)
        On Error Resume Next
        ' GetRootDSE runs before the arguments are stored, so while _user is still empty it first
        ' loads any registry pair; a full, non-blank argument pair then replaces that pair.
        GetRootDSE()
        If Trim(ADUsername) <> "" And Trim(ADPassword) <> "" Then
            _user = ADUsername
            _pass = ADPassword
        End If
        Err.Clear()
    End Sub

    Sub New()
        On Error Resume Next
        ' The parameterless form takes its credentials from the registry only; the second read
        ' does nothing when the read inside GetRootDSE already filled both fields.
        GetRootDSE()
        ReadUserNameAndPassword(ClearPass)
        Err.Clear()
    End Sub

    Public Sub ReadUserNameAndPassword(Optional ByVal EncPassWord As String = ClearPass) Implements iADSIEditor.ReadUserNameAndPassword
        On Error Resume Next
        Dim MD5 As String = ""
        Dim MD5x As String = ""
        Dim SecurePass1 As String = ""
        Dim SecurePass2 As String = ""
        Dim UserName As String = ""

        ' The passphrase is hashed first; the hash is the whole key for the stored password and
        ' the suffix of the key for the stored user name.
        MD5 = Crypto.GenerateMD5Hash(EncPassWord, True)

        ' No registry access happens when both fields are already set, so an explicitly supplied
        ' pair is never replaced by stored values.
        If _user = "" Or _pass = "" Then

            'Read secure 1:
            SecurePass1 = RegistryRW_STR("HKCU\Software\Selravio\AD\Securet1", True, False)
            SecurePass2 = RegistryRW_STR("HKCU\Software\Selravio\AD\Securet2", True, False)
            ' The user hive is tried first; when either of its two values is missing, both are
            ' discarded and the machine hive is read instead, so a pair never mixes values from
            ' the two hives.
            If SecurePass1 = "" Or SecurePass2 = "" Then
                SecurePass1 = ""
                SecurePass2 = ""
                'also read HKLM
                SecurePass1 = RegistryRW_STR("HKLM\Software\Selravio\AD\Securet1", True, False)
                SecurePass2 = RegistryRW_STR("HKLM\Software\Selravio\AD\Securet2", True, False)
            End If

            If SecurePass1 <> "" And SecurePass2 <> "" Then
                ' Securet2 decrypts with the passphrase hash to the password; that password
                ' followed by the hash then decrypts Securet1 to the user name, the reverse of the
                ' order SaveUserNameAndPassword uses.
                MD5x = Crypto.Decrypt(SecurePass2, MD5)
                If MD5x <> "" Then
                    UserName = Crypto.Decrypt(SecurePass1, MD5x & MD5)
                    ' The fields change only when both decryptions yield text, so a wrong
                    ' passphrase or damaged value leaves the earlier credentials untouched.
                    If UserName <> "" Then
                        _user = UserName
                        _pass = MD5x
                    End If
                End If
            End If 'read from registry
        End If

        Err.Clear()
    End Sub

    Public Function IsCertificateRevoked( _
            ByVal CertBytes As Byte(), _
            Optional ByVal TestEndCertOnly As Boolean = False, _
            Optional ByRef IsRevoked As Boolean = False, _
            Optional ByRef StatusUnknown As Boolean = False, _
            Optional ByRef isExpired As Boolean = False, _
            Optional ByRef InvalidSignature As Boolean = False _
            ) As Boolean Implements iADSIEditor.IsCertificateRevoked
        On Error Resume Next
        ' The ByRef flags go straight through to PlainHelper.IsCertificateRevoked, so the caller
        ' gets whatever it sets; if that call raises, the result stays at the default False.
        IsCertificateRevoked = PlainHelper.IsCertificateRevoked(CertBytes, TestEndCertOnly, IsRevoked, StatusUnknown, isExpired, InvalidSignature)
        Err.Clear()
    End Function

    ''' <summary>
    ''' Always writes to the machine hive, while ReadUserNameAndPassword tries the user hive first,
    ''' so a complete pair under the user hive takes precedence over anything saved here.
    ''' </summary>
    Public Sub SaveUserNameAndPassword(ByVal sUsername As String, ByVal sPassword As String, Optional ByVal EncPassWord As String = "") Implements iADSIEditor.SaveUserNameAndPassword
        On Error Resume Next
        Dim SecurePass As String = ""
        Dim SecureUser As String = ""
        Dim sMD5 As String = ""

        ' A blank passphrase falls back to the default, so a save and a later read that both omit
        ' the passphrase derive the same key.
        If Trim(EncPassWord) = "" Then EncPassWord = ClearPass
        sMD5 = Crypto.GenerateMD5Hash(EncPassWord, True)
        ' Nothing is stored unless both values are non-empty; the user name is encrypted with the
        ' password plus the hash, and the password with the hash alone, which is what the reader's
        ' two-step decrypt expects.
        If sUsername <> "" And sPassword <> "" Then
            SecurePass = Crypto.Encrypt(sUsername, sPassword & sMD5)
            SecureUser = Crypto.Encrypt(sPassword, sMD5)

            RegistryRW_STR("HKLM\Software\Selravio\AD\Securet1", True, False) = SecurePass
            RegistryRW_STR("HKLM\Software\Selravio\AD\Securet2", True, False) = SecureUser
        End If
        Err.Clear()
    End Sub


    Private Sub ReadADPath()
        On Error Resume Next
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Fills the cached server and naming context: registry values first, and only when either is
    ''' still empty a bind to RootDSE, whose answers go back into the registry for the next run.
    ''' </summary>
    Private Sub GetRootDSE()
        On Error Resume Next
        Dim Entry As DirectoryEntry

        ' Credentials are loaded here as well, so every member that calls GetRootDSE also picks up
        ' a registry pair when none has been set yet.
        If Trim(_user) = "" Or Trim(_pass) = "" Then ReadUserNameAndPassword(ClearPass)
        If _ADServer = "" Then _ADServer = RegistryRW_STR("HKLM\Software\Selravio\AD\ADServer", True, False)
        If _defaultNamingContext = "" Then _defaultNamingContext = RegistryRW_STR("HKLM\Software\Selravio\AD\defaultNamingContext", True, False)

        If _ADServer = "" Or _defaultNamingContext = "" Then

            ' RootDSE is opened without a server name or credentials, so the lookup uses the
            ' process identity and whichever domain controller the client locator chooses.
            Entry = New DirectoryEntry("LDAP://RootDSE")
            _defaultNamingContext = Entry.Properties("defaultNamingContext").Value
            _ADServer = Entry.Properties("dnsHostName").Value

            ' The cache is written only when both values came back, so a partial answer is simply
            ' retried on the next call.
            If _defaultNamingContext <> "" And _ADServer <> "" Then

                RegistryRW_STR("HKLM\Software\Selravio\AD\defaultNamingContext", True, False) = _defaultNamingContext
                RegistryRW_STR("HKLM\Software\Selravio\AD\ADServer", True, False) = _ADServer
            End If

            Entry.Close()
            Entry = Nothing

        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns True when the partition entry can be bound, whether it existed already or was just
    ''' created; any failure along the way leaves the result False.
    ''' </summary>
    Public Function CreateApplicationPartition( _
            Optional ByVal DCADsPath As String = "", _
            Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
            Optional ByVal Description As String = "Selravio AD Partition", _
            Optional ByVal ADUsername As String = "", _
            Optional ByVal ADPassword As String = "" _
            ) As Boolean Implements iADSIEditor.CreateApplicationPartition
        On Error Resume Next

        Dim sLeft As String = ""
        Dim sRight As String = ""
        Dim Entry As DirectoryEntry = Nothing
        Dim ApplicationPartition As DirectoryEntry = Nothing
        Dim LDAPPath As String = ""
        Dim newName As String = ""
        Dim PartitionExists As Boolean = False
        Dim returnValue As Boolean = False


        GetRootDSE()

        ' With no container path given, the domain root on the cached server is used; if either
        ' cached value is empty the path stays empty and the function returns False.
        If Trim(DCADsPath) = "" Then
            If _defaultNamingContext <> "" And _ADServer <> "" Then
                DCADsPath = "LDAP://" & _ADServer & "/" & _defaultNamingContext
            End If
        End If
        ' A bare name gets a DC= prefix, so a PartitionPath of Tokens becomes DC=Tokens, while
        ' anything containing an equals sign is used as given.
        If Trim(PartitionPath) <> "" Then
            If InStr(PartitionPath, "=") = 0 Then
                PartitionPath = "DC=" & Trim(PartitionPath)
            End If
        End If

        ' Blank arguments borrow the stored pair, and a full argument pair then replaces the
        ' stored one, so after these two blocks both sides agree whenever either held a full pair.
        If Trim(ADUsername) = "" Or Trim(ADPassword) = "" Then
            If Trim(_user) <> "" And Trim(_pass) <> "" Then
                ADUsername = _user
                ADPassword = _pass
            End If
        End If

        If Trim(ADUsername) <> "" And Trim(ADPassword) <> "" Then
            _user = ADUsername
            _pass = ADPassword
        End If

        PartitionExists = False

        If DCADsPath <> "" And PartitionPath <> "" Then

            Err.Clear()
            sRight = Split(DCADsPath, "/")(UBound(Split(DCADsPath, "/")))

            If sRight <> "" Then

                ' The extra minus one drops the slash between server part and naming context; a
                ' path without any slash gives an empty or shortened sLeft and skips the existence
                ' check.
                sLeft = Left(DCADsPath, Len(DCADsPath) - 1 - Len(sRight))

                If sLeft <> "" Then

                    LDAPPath = sLeft & "/" & PartitionPath & "," & sRight

                    If Trim(ADUsername) <> "" And Trim(ADPassword) <> "" Then
                        Entry = New DirectoryEntry(LDAPPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                    Else
                        Entry = New DirectoryEntry(LDAPPath)
                    End If

                    ' DirectoryEntry binds lazily, so reading Name is what actually contacts the
                    ' server; a non-empty name with no error means the partition already exists.
                    Err.Clear()
                    newName = Trim(Entry.Name)
                    If newName <> "" Then
                        If Err.Number = 0 Then
                            PartitionExists = True
                            _PartitionExists = True
                            returnValue = True
                        Else
                            ' After a failed credentialed bind, one more attempt is made with the
                            ' process identity before the partition is considered missing.
                            Entry.Close()
                            Entry = Nothing

                            Err.Clear()
                            Entry = New DirectoryEntry(LDAPPath)
                            Err.Clear()
                            newName = Trim(Entry.Name)
                            If newName <> "" Then
                                If Err.Number = 0 Then
                                    PartitionExists = True
                                    _PartitionExists = True
                                    returnValue = True
                                End If
                            End If
                        End If
                    Else
                        ' An empty name is handled like an error: the entry is rebound once
                        ' without explicit credentials and checked again.
                        Entry.Close()
                        Entry = Nothing

                        Err.Clear()
                        Entry = New DirectoryEntry(LDAPPath)
                        Err.Clear()
                        newName = Trim(Entry.Name)
                        If newName <> "" Then
                            If Err.Number = 0 Then
                                PartitionExists = True
                                _PartitionExists = True
                                returnValue = True
                            End If
                        End If
                    End If
                    Entry.Close()
                    Entry = Nothing
                End If
            End If


            If PartitionExists = False Then

                Err.Clear()
                'Create a Domain Partition object that enables domain and computer objects to be moved into the partition.

                If Trim(ADUsername) <> "" And Trim(ADPassword) <> "" Then
                    ' Adding FastBind here makes the bind skip the usual object-class lookup on
                    ' the container before the partition child is added.
                    Entry = New DirectoryEntry(DCADsPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.FastBind Or AuthenticationTypes.Delegation)
                Else
                    Entry = New DirectoryEntry(DCADsPath)
                End If

                ' The partition is added as a domainDNS child of the container path; the child is
                ' only written to the directory by the CommitChanges that follows.
                ApplicationPartition = Entry.Children.Add(PartitionPath, "domainDNS")

                ' The instance type is the writeable flag 4 combined with 1, giving 5, and the
                ' three descriptive attributes all get the same Description text.
                ApplicationPartition.Properties("instanceType").Value = DS_INSTANCETYPE_NC_IS_WRITEABLE Or 1
                ApplicationPartition.Properties("description").Value = Description
                ApplicationPartition.Properties("adminDescription").Value = Description
                ApplicationPartition.Properties("adminDisplayName").Value = Description

                ApplicationPartition.CommitChanges()

                ' The same attributes are set and committed a second time; under Resume Next, a
                ' failed first commit is simply followed by this second attempt.
                ApplicationPartition.Properties("instanceType").Value = DS_INSTANCETYPE_NC_IS_WRITEABLE Or 1
                ApplicationPartition.Properties("description").Value = Description
                ApplicationPartition.Properties("adminDescription").Value = Description
                ApplicationPartition.Properties("adminDisplayName").Value = Description

                ApplicationPartition.CommitChanges()

                Entry.CommitChanges()
                ApplicationPartition.Close()
                Entry.Close()

                ' Success after creation is judged only by binding LDAPPath again; when the
                ' earlier path split produced no LDAPPath, the function returns False even if the
                ' add went through.
                If LDAPPath <> "" Then
                    If Trim(ADUsername) <> "" And Trim(ADPassword) <> "" Then
                        Entry = New DirectoryEntry(LDAPPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                    Else
                        Entry = New DirectoryEntry(LDAPPath)
                    End If

                    Err.Clear()
                    newName = Trim(Entry.Name)
                    If newName <> "" Then
                        If Err.Number = 0 Then
                            PartitionExists = True
                            _PartitionExists = True
                            returnValue = True
                        End If
                    End If

                    Entry.Close()
                    Entry = Nothing
                End If

            Else
                ' An existing partition is reported as True without any change being made to it.
                returnValue = True
            End If
        End If

        ApplicationPartition = Nothing

        Entry = Nothing

        Err.Clear()
        CreateApplicationPartition = returnValue

    End Function

    Public Property IniFile(Optional ByVal TokenID As String = "", _
                         Optional ByVal DCADsPath As String = "", _
                         Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                         Optional ByVal ADUsername As String = "", _
                         Optional ByVal ADPassword As String = "", _
                         Optional ByVal DoCreate As Boolean = False _
                         ) As String Implements iADSIEditor.IniFile
        Get
            On Error Resume Next
            Dim IniFileValue As String = ""

            ' An empty token id skips the directory and yields an empty string; otherwise the id
            ' is upper-cased, and the token bytes come back decoded as UTF-8 text.
            If TokenID <> "" Then
                TokenID = Trim(UCase(TokenID))
                ' Passing True for DoCreate has no effect here, because the SoftToken getter reads
                ' the token and never creates anything.
                IniFileValue = SoftTokenSTR(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, True)
            End If

            Err.Clear()
            IniFile = IniFileValue
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            Dim retByteValue() As Byte = {}

            ' In the setter Value is a file path, and the token id is the file name up to its
            ' first dot, trimmed and upper-cased, so a file named ab12.cfg.bak gives AB12 and
            ' replaces any TokenID argument.
            If Value <> "" Then
                Err.Clear()
                If IO.File.Exists(Value) Then
                    TokenID = UCase(Trim(Split(Split(Value, "\")(UBound(Split(Value, "\"))), ".")(0)))

                    If TokenID <> "" Then
                        ' The file's bytes are stored raw, with no text conversion; an empty file
                        ' or a read error leaves the directory untouched.
                        retByteValue = IO.File.ReadAllBytes(Value)

                        Err.Clear()
                        If retByteValue.Length > 0 Then
                            If Err.Number = 0 Then
                                SoftToken(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate) = retByteValue
                            End If
                        End If
                    End If
                End If
            End If

            Err.Clear()
        End Set
    End Property

    Public Property SoftTokenSTR(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False, Optional ByVal Description As String = "") As String Implements iADSIEditor.SoftTokenSTR
        Get
            On Error Resume Next
            Dim retByteValue() As Byte = {}
            Dim retStringValue As String = ""

            ' A missing token or a failed read gives an empty byte array from SoftToken, which
            ' decodes to an empty string.
            retByteValue = SoftToken(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
            retStringValue = Encoding.UTF8.GetString(retByteValue)
            Return retStringValue
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            Dim retByteValue() As Byte
            Dim tFile As String = Value
            Dim tToken As String = ""
            Dim rINI As INIDatei = Nothing

            Err.Clear()

            ' Value is treated as a file only when it contains a backslash, has no line breaks and
            ' names an existing file; otherwise Value itself is the text that gets stored.
            If InStr(Value, "\") > 0 Then
                If InStr(Value, vbLf) = 0 And InStr(Value, vbCr) = 0 Then
                    If IO.File.Exists(Value) Then
                        If Err.Number = 0 Then
                            ' An .ini file gets a LastUpload stamp in its Generic section before
                            ' it is read, so the uploaded text already contains that stamp.
                            If Right(LCase(Value), 4) = ".ini" Then
                                rINI = New INIDatei(Value, False, False, Nothing)
                                rINI.WertSchreiben("Generic", "LastUpload", Date_SecondsSTR(Now))
                                rINI = Nothing
                            End If
                            If Trim(IO.File.ReadAllText(Value)) <> "" Then
                                If Err.Number = 0 Then
                                    tFile = IO.File.ReadAllText(Value)
                                    If tFile <> "" And Err.Number = 0 Then
                                        If Trim(tToken) = "" Then

                                            ' The token name from the file is derived exactly as
                                            ' in IniFile: the file name up to its first dot,
                                            ' trimmed and upper-cased.
                                            tToken = UCase(Trim(Split(Split(Value, "\")(UBound(Split(Value, "\"))), ".")(0)))

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If ' really seems to be a file, we want to store ...

            Err.Clear()

            ' Zeroing first means a non-zero LastSaveUSN afterwards shows that the SoftToken
            ' setter reached a write or an identical-content comparison.
            LastSaveUSN = 0

            ' The text is stored as UTF-8 bytes, the same encoding the getter decodes.
            retByteValue = Encoding.UTF8.GetBytes(tFile)
            SoftToken(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate, Description) = retByteValue

            If LastSaveUSN <> 0 Then

                ' After a save, an .ini source file gets the new uSNChanged written back to its
                ' Generic section; this happens after the upload, so the stored blob does not
                ' contain it.
                If Right(LCase(Value), 4) = ".ini" Then
                    rINI = New INIDatei(Value, False, False, Nothing)
                    rINI.WertSchreiben("Generic", "uSNChanged", CStr(LastSaveUSN))
                    rINI = Nothing
                End If

            End If

            ' When the file's own name differs from TokenID, ignoring case, the same bytes are
            ' stored a second time under that name; TokenID AB12 with a file cd34.ini writes both
            ' AB12 and CD34.
            If Trim(tToken) <> "" And LCase(Trim(TokenID)) <> LCase(Trim(tToken)) Then

                LastSaveUSN = 0

                ' LastSaveUSN was zeroed again just before, so the .ini file ends up with the
                ' uSNChanged of this second entry.
                SoftToken(tToken, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate, Description) = retByteValue
                If LastSaveUSN <> 0 Then

                    If Right(LCase(Value), 4) = ".ini" Then
                        rINI = New INIDatei(Value, False, False, Nothing)
                        rINI.WertSchreiben("Generic", "uSNChanged", CStr(LastSaveUSN))
                        rINI = Nothing
                    End If

                End If
            End If


            Err.Clear()
        End Set
    End Property

    Private Function ConvertToInt64(ByVal largeInt As Object) As Int64
        On Error Resume Next
        Err.Clear()
    End Function

    Public ReadOnly Property SoftToken_uSNChanged(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As String Implements iADSIEditor.SoftToken_uSNChanged
        Get
            ' Text form of SoftToken_uSN_Changed for COM callers: the ULong is converted
            ' implicitly, so an unreadable entry gives the string 0.
            SoftToken_uSNChanged = SoftToken_uSN_Changed(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
        End Get
    End Property

    ''' <summary>
    ''' Reads only the token entry's uSNChanged, not its blob; the result stays 0 when the entry
    ''' cannot be bound or the read raises.
    ''' </summary>
    Public ReadOnly Property SoftToken_uSN_Changed(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As ULong Implements iADSIEditor.SoftToken_uSN_Changed
        Get
            On Error Resume Next

            Dim DN As String = ""
            Dim e As DirectoryEntry = Nothing

            Dim ADPath As String = ""

            Dim uSNChanged_HighPart As Long = 0
            Dim uSNChanged_LowPart As Long = 0

            Dim uSN_Changed As ULong = 0

            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"

            If DoCreate = False Then
                ' A trimmed registry value of exactly 1 under ForceCreate switches DoCreate on for
                ' this call only; any other value, or a failed read, leaves DoCreate as passed.
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If


            ' Token ids are trimmed and upper-cased here as in every accessor, so ab12 and AB12
            ' address the same entry.
            TokenID = Trim(UCase(TokenID))

            GetRootDSE()

            If Trim(PartitionPath) <> "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            ' An argument pair wins only when both parts are non-empty, and it then replaces the
            ' stored pair for every later call on the instance.
            If ADPassword <> "" And ADUsername <> "" Then
                _user = ADUsername
                _pass = ADPassword
            Else

                If _user <> "" And _pass <> "" Then
                    ADUsername = _user
                    ADPassword = _pass
                End If

            End If

            ' All four parts of the entry path have to be known; for token AB12 the path is
            ' CN=AB12,OU=SoftToken,<partition>,<naming context> on the cached server.
            If PartitionPath <> "" And _defaultNamingContext <> "" And _ADServer <> "" And Trim(TokenID) <> "" Then

                ADPath = "LDAP://" & _ADServer & "/CN=" & TokenID & ",OU=SoftToken," & PartitionPath & "," & _defaultNamingContext


                Err.Clear()

                If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                    e = New DirectoryEntry(ADPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                Else
                    e = New DirectoryEntry(ADPath)
                End If


                ' Reading Name forces the bind; an error or an empty name leads to one retry with
                ' the process identity, and a second failure leaves the result 0.
                DN = e.Name

                If e Is Nothing Or Err.Number <> 0 Or DN = "" Then

                    Err.Clear()

                    e = New DirectoryEntry(ADPath)

                    DN = e.Name

                    If e Is Nothing Or Err.Number <> 0 Or DN = "" Then
                        GoTo FuncOut
                    Else
                        Err.Clear()

                        ' uSNChanged comes back as a COM large integer with HighPart and LowPart,
                        ' recombined as High times 2 to the 32nd plus Low; HighPart 1 and LowPart
                        ' 5 give 4294967301.
                        uSNChanged_HighPart = e.InvokeGet("uSNChanged").HighPart
                        uSNChanged_LowPart = e.InvokeGet("uSNChanged").LowPart

                        uSN_Changed = uSNChanged_HighPart * (2 ^ 32) + uSNChanged_LowPart

                        If Err.Number = 0 Then
                            ' The value is returned only when no step raised, so a partly failed
                            ' read yields 0 rather than a half-built number.
                            SoftToken_uSN_Changed = uSN_Changed
                        End If
                    End If
                Else
                    Err.Clear()

                    uSNChanged_HighPart = e.InvokeGet("uSNChanged").HighPart
                    uSNChanged_LowPart = e.InvokeGet("uSNChanged").LowPart

                    uSN_Changed = uSNChanged_HighPart * (2 ^ 32) + uSNChanged_LowPart
                    If Err.Number = 0 Then
                        SoftToken_uSN_Changed = uSN_Changed
                    End If
                End If
            End If


FuncOut:    Err.Clear()

        End Get
    End Property

    ''' <summary>
    ''' Uses the same path and bind fallback as SoftToken_uSN_Changed but returns the entry's
    ''' whenChanged; when nothing can be read, the default Date value comes back.
    ''' </summary>
    Public ReadOnly Property SoftTokenChanged(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As Date Implements iADSIEditor.SoftTokenChanged
        Get
            On Error Resume Next

            Dim DN As String = ""
            Dim e As DirectoryEntry = Nothing

            Dim ADPath As String = ""

            Dim when1 As Date

            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"

            If DoCreate = False Then
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If


            TokenID = Trim(UCase(TokenID))

            GetRootDSE()

            If Trim(PartitionPath) <> "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            If ADPassword <> "" And ADUsername <> "" Then
                _user = ADUsername
                _pass = ADPassword
            Else

                If _user <> "" And _pass <> "" Then
                    ADUsername = _user
                    ADPassword = _pass
                End If

            End If

            If PartitionPath <> "" And _defaultNamingContext <> "" And _ADServer <> "" And Trim(TokenID) <> "" Then

                ADPath = "LDAP://" & _ADServer & "/CN=" & TokenID & ",OU=SoftToken," & PartitionPath & "," & _defaultNamingContext


                Err.Clear()

                If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                    e = New DirectoryEntry(ADPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                Else
                    e = New DirectoryEntry(ADPath)
                End If


                DN = e.Name

                If e Is Nothing Or Err.Number <> 0 Or DN = "" Then

                    Err.Clear()

                    e = New DirectoryEntry(ADPath)

                    DN = e.Name

                    If e Is Nothing Or Err.Number <> 0 Or DN = "" Then
                        GoTo FuncOut
                    Else

                        Err.Clear()

                        ' whenChanged is converted to Date as the directory returns it and is
                        ' assigned only after an error-free read.
                        when1 = e.InvokeGet("whenChanged")
                        If Err.Number = 0 Then
                            SoftTokenChanged = when1
                        End If
                    End If
                Else

                    Err.Clear()

                    when1 = e.InvokeGet("whenChanged")
                    If Err.Number = 0 Then
                        SoftTokenChanged = when1
                    End If

                End If
            End If


FuncOut:    Err.Clear()

        End Get
    End Property

    Public Property SoftToken(ByVal TokenID As String, _
                         Optional ByVal DCADsPath As String = "", _
                         Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                         Optional ByVal ADUsername As String = "", _
                         Optional ByVal ADPassword As String = "", _
                         Optional ByVal DoCreate As Boolean = False, _
                         Optional ByVal Description As String = "" _
                         ) As Byte() Implements iADSIEditor.SoftToken
        Get
            On Error Resume Next

            Dim DN As String = ""
            Dim f As DirectoryEntry = Nothing
            Dim ret As Byte() = {}

            Dim ADPath As String = ""

            Dim uSNChanged_HighPart As Long = 0
            Dim uSNChanged_LowPart As Long = 0
            Dim uSN_Changed As ULong = 0
            Dim errdesc As String = ""

            ' An empty partition name falls back to the default so that the entry path can still
            ' be built.
            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"

            If DoCreate = False Then
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If

            ' retValue starts as the empty array, so every failure path returns zero bytes rather
            ' than Nothing, and SoftTokenSTR can decode the result safely.
            Dim retValue As Byte() = ret

            TokenID = Trim(UCase(TokenID))

            GetRootDSE()

            If Trim(PartitionPath) <> "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            ' As in the other accessors, a full argument pair replaces the stored credentials, and
            ' blank arguments borrow the stored pair for this bind.
            If ADPassword <> "" And ADUsername <> "" Then
                _user = ADUsername
                _pass = ADPassword
            Else

                If _user <> "" And _pass <> "" Then
                    ADUsername = _user
                    ADPassword = _pass
                End If

            End If

            If PartitionPath <> "" And _defaultNamingContext <> "" And _ADServer <> "" And Trim(TokenID) <> "" Then

                ADPath = "LDAP://" & _ADServer & "/CN=" & TokenID & ",OU=SoftToken," & PartitionPath & "," & _defaultNamingContext


                Err.Clear()

                If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                    f = New DirectoryEntry(ADPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                Else
                    f = New DirectoryEntry(ADPath)
                End If


                ' Reading Name is what forces the bind; an error or an empty name closes the entry
                ' and retries once with the process identity.
                DN = f.Name

                If f Is Nothing Or Err.Number <> 0 Or DN = "" Then

                    If errdesc = "" And Err.Number <> 0 Then
                        errdesc = Err.Description
                    End If

                    f.Close()
                    f = Nothing

                    Err.Clear()

                    f = New DirectoryEntry(ADPath)

                    DN = f.Name

                    If f Is Nothing Or Err.Number <> 0 Or DN = "" Then

                        If errdesc = "" And Err.Number <> 0 Then
                            errdesc = Err.Description
                        End If

                    Else
                        Err.Clear()

                        ' The blob is read with InvokeGet; only after an error-free read are the
                        ' bytes and the entry's uSNChanged recorded, so LastLoadUSN keeps its old
                        ' value when the token is missing.
                        ret = f.InvokeGet(TokenValue)
                        If Err.Number = 0 Then

                            retValue = ret

                            uSNChanged_HighPart = f.InvokeGet("uSNChanged").HighPart
                            uSNChanged_LowPart = f.InvokeGet("uSNChanged").LowPart

                            uSN_Changed = uSNChanged_HighPart * (2 ^ 32) + uSNChanged_LowPart

                            LastLoadUSN = uSN_Changed

                        End If

                    End If
                Else
                    Err.Clear()

                    ret = f.InvokeGet(TokenValue)
                    If Err.Number = 0 Then

                        retValue = ret

                        uSNChanged_HighPart = f.InvokeGet("uSNChanged").HighPart
                        uSNChanged_LowPart = f.InvokeGet("uSNChanged").LowPart

                        uSN_Changed = uSNChanged_HighPart * (2 ^ 32) + uSNChanged_LowPart

                        LastLoadUSN = uSN_Changed

                    End If

                End If
            End If


            ' Close runs on every path, even when no entry was bound; under Resume Next an error
            ' there is skipped.
            f.Close()
            Err.Clear()
            SoftToken = retValue
        End Get
        Set(ByVal Value As Byte())
            ' Writes the token bytes: when the entry can't be bound, it is created under the OU
            ' from SoftTokenObject; when it exists, it is rewritten only if the bytes differ, and
            ' each completed path ends by storing uSNChanged in LastSaveUSN.
            On Error Resume Next
            Dim valueChanged As Boolean = False
            Dim valueScan As Integer = 0


            Dim DN As String = ""
            Dim e As DirectoryEntry = Nothing
            Dim f As DirectoryEntry = Nothing
            Dim ret As Byte() = {}
            Dim ADPath As String = ""

            Dim uSNChanged_HighPart As Long = 0
            Dim uSNChanged_LowPart As Long = 0

            Dim uSN_Changed As ULong = 0
            Dim errdesc As String = ""

            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"

            If DoCreate = False Then
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If


            TokenID = Trim(UCase(TokenID))

            GetRootDSE()

            If Trim(PartitionPath) <> "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            If ADPassword <> "" And ADUsername <> "" Then
                _user = ADUsername
                _pass = ADPassword
            Else

                If _user <> "" And _pass <> "" Then
                    ADUsername = _user
                    ADPassword = _pass
                End If

            End If

            If PartitionPath <> "" And _defaultNamingContext <> "" And _ADServer <> "" And Trim(TokenID) <> "" Then


                ADPath = "LDAP://" & _ADServer & "/CN=" & TokenID & ",OU=SoftToken," & PartitionPath & "," & _defaultNamingContext


                Err.Clear()

                If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                    f = New DirectoryEntry(ADPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                Else
                    f = New DirectoryEntry(ADPath)
                End If


                ' The first bind uses the credentials when present; an error or empty name closes
                ' it and repeats the same kind of bind once before the entry is treated as
                ' missing.
                DN = f.Name

                If f Is Nothing Or Err.Number <> 0 Or DN = "" Then
                    f.Close()
                    f = Nothing

                    Err.Clear()

                    If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                        f = New DirectoryEntry(ADPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                    Else
                        f = New DirectoryEntry(ADPath)
                    End If


                    Err.Clear()
                    DN = f.Name

                End If

                ' An entry that still can't be bound is treated as absent: the OU is requested,
                ' with one retry, and created there when DoCreate or CreationMode allows.
                If f Is Nothing Or Err.Number <> 0 Or DN = "" Then

                    If errdesc = "" And Err.Number <> 0 Then
                        errdesc = Err.Description
                    End If

                    Err.Clear()

                    ' The flag is cleared before the call so that only an OU created inside this
                    ' call can set it.
                    SofttokenJustCreated = False

                    e = SoftTokenObject(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)

                    If e Is Nothing Then

                        If errdesc = "" And Err.Number <> 0 Then
                            errdesc = Err.Description
                        End If

                        Err.Clear()
                        e = SoftTokenObject(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)

                    End If

                    If e Is Nothing Then
                        If errdesc = "" And Err.Number <> 0 Then
                            errdesc = Err.Description
                        End If
                    Else

                        ' A freshly created OU has ChangePermsEveryone applied once more before
                        ' the token entry is added under it.
                        If (SofttokenJustCreated = True) Then
                            ChangePermsEveryone(e)
                            SofttokenJustCreated = False
                        End If

                        ' The new entry is committed bare first, so the object exists before its
                        ' blob attribute is written and committed in a second step.
                        f = e.Children.Add("CN=" & TokenID, TokenClass)
                        f.CommitChanges()

                        ' The byte array is wrapped in a one-element array so that InvokeSet
                        ' stores the whole array as a single attribute value.
                        f.InvokeSet(TokenValue, {Value})
                        f.CommitChanges()

                        e.CommitChanges()

                        ' The description is written only when the entry is created; later saves
                        ' to an existing entry never change it.
                        If Description <> "" Then
                            f.InvokeSet("description", {Description})
                            f.CommitChanges()
                            e.CommitChanges()
                        End If


                        ' Each newly created token entry gets the Allow-everyone rule from
                        ' ChangePermsEveryone after its attributes are committed.
                        ChangePermsEveryone(f)

                        uSNChanged_HighPart = f.InvokeGet("uSNChanged").HighPart
                        uSNChanged_LowPart = f.InvokeGet("uSNChanged").LowPart

                        uSN_Changed = uSNChanged_HighPart * (2 ^ 32) + uSNChanged_LowPart

                        LastSaveUSN = uSN_Changed


                    End If
                Else

                    Err.Clear()

                    ' The stored blob is read first; a read error, as when the attribute has no
                    ' value yet, leads to an unconditional write.
                    ret = f.InvokeGet(TokenValue)
                    If Err.Number <> 0 Then

                        f.InvokeSet(TokenValue, {Value})
                        f.CommitChanges()

                        e.CommitChanges()

                        uSNChanged_HighPart = f.InvokeGet("uSNChanged").HighPart
                        uSNChanged_LowPart = f.InvokeGet("uSNChanged").LowPart

                        uSN_Changed = uSNChanged_HighPart * (2 ^ 32) + uSNChanged_LowPart

                        LastSaveUSN = uSN_Changed

                    Else ''already existing, but is different OR is identical

                        ' Bytes are compared one by one only when both arrays have the same
                        ' non-zero length; any length difference or an empty stored value counts
                        ' as a change, so 3 stored bytes against 4 new ones are written without
                        ' scanning.
                        If ret.Length > 0 And ret.Length = Value.Length Then
                            valueScan = 0
                            ' The scan stops at the first differing byte, which marks the value as
                            ' changed.
                            For Each xx As Byte In ret
                                If xx <> Value(valueScan) Then
                                    valueChanged = True
                                    Exit For
                                End If
                                valueScan += 1
                            Next
                        Else
                            valueChanged = True
                        End If

                        If valueChanged = True Then 'it is different, so S E T !

                            f.InvokeSet(TokenValue, {Value})
                            f.CommitChanges()

                            e.CommitChanges()

                            uSNChanged_HighPart = f.InvokeGet("uSNChanged").HighPart
                            uSNChanged_LowPart = f.InvokeGet("uSNChanged").LowPart

                            uSN_Changed = uSNChanged_HighPart * (2 ^ 32) + uSNChanged_LowPart

                            LastSaveUSN = uSN_Changed

                        Else 'it is identical, so pretend that it has been SAVED !

                            ' Identical content skips the write but still reads the current
                            ' uSNChanged into LastSaveUSN, so callers cannot tell it apart from a
                            ' completed save.
                            uSNChanged_HighPart = f.InvokeGet("uSNChanged").HighPart
                            uSNChanged_LowPart = f.InvokeGet("uSNChanged").LowPart

                            uSN_Changed = uSNChanged_HighPart * (2 ^ 32) + uSNChanged_LowPart

                            LastSaveUSN = uSN_Changed

                        End If
                    End If


                End If
            End If


            Err.Clear()
        End Set
    End Property


    ''' <summary>
    ''' Adds an Allow GenericAll rule for the World SID, inherited by all descendants, after
    ''' removing a matching Deny rule, then commits; returns True only when that commit raises no
    ''' error.
    ''' </summary>
    Public Function ChangePermsEveryone(ByRef ADObject As DirectoryEntry) As Boolean Implements iADSIEditor.ChangePermsEveryone
        On Error Resume Next
        Dim Error_Dsc As String = ""

        Dim DN As String = ""
        Dim oldAuthType As AuthenticationTypes = AuthenticationTypes.None
        Dim objADSec As ActiveDirectorySecurity = Nothing
        ' The World SID is translated to an account name, so the rules use the local name of the
        ' Everyone group.
        Dim identityREF As New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
        Dim mAccount As NTAccount = TryCast(identityREF.Translate(GetType(NTAccount)), NTAccount)

        Dim newRule As New ActiveDirectoryAccessRule(mAccount, ActiveDirectoryRights.GenericAll, Security.AccessControl.AccessControlType.Allow, ActiveDirectorySecurityInheritance.All)
        Dim dRule As New ActiveDirectoryAccessRule(mAccount, ActiveDirectoryRights.GenericAll, Security.AccessControl.AccessControlType.Deny, ActiveDirectorySecurityInheritance.All)

        Dim returnValue As Boolean = False


        ' A Nothing entry skips all work and returns False.
        If ADObject Is Nothing Then GoTo PermDown


        Err.Clear()
        ' Name is read to force the bind; the security descriptor is only touched when the entry
        ' binds with a non-empty name.
        DN = ADObject.Name
        'Error handling
        If DN <> "" And Err.Number = 0 Then


            objADSec = Nothing
            Err.Clear()
            objADSec = ADObject.ObjectSecurity 'ACL

            ' When ObjectSecurity can't be read, the entry's authentication type is set to
            ' Anonymous and committed; this path never sets the result to True.
            If objADSec Is Nothing Then

                Err.Clear()

                oldAuthType = ADObject.AuthenticationType

                ADObject.AuthenticationType = AuthenticationTypes.Anonymous
                ADObject.CommitChanges()

                Error_Dsc = Err.Description

                Err.Clear()

            Else

                Err.Clear()

                ' RemoveAccessRule drops only a Deny rule with the same identity, rights and
                ' inheritance and just reports False when none exists, so the Allow rule is added
                ' in either case.
                objADSec.RemoveAccessRule(dRule)
                objADSec.AddAccessRule(newRule)
                ' CommitChanges writes the changed descriptor back to the directory, and the
                ' return value depends on this commit alone.
                ADObject.CommitChanges()
                If Err.Number = 0 Then returnValue = True

                Error_Dsc = Err.Description

                Err.Clear()
            End If
        End If 'error handling
PermDown:
        'finally:
        Err.Clear()
        ChangePermsEveryone = returnValue

    End Function

    ''' <summary>
    ''' Returns the OU=SoftToken container inside the partition, bound with the stored or passed
    ''' credentials; when no bind succeeds and DoCreate is set, it creates the partition if needed
    ''' and then the OU.
    ''' </summary>
    Public ReadOnly Property SoftTokenObject( _
            Optional ByVal DCADsPath As String = "", _
            Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
            Optional ByVal ADUsername As String = "", _
            Optional ByVal ADPassword As String = "", _
            Optional ByVal DoCreate As Boolean = False _
            ) As DirectoryEntry Implements iADSIEditor.SoftTokenObject
        Get
            On Error Resume Next
            Dim retentry As DirectoryEntry = Nothing
            Dim eSoftToken As DirectoryEntry = Nothing
            Dim newName As String = ""
            Dim LDAPPath As String = ""
            Dim returnvalue As Boolean = False
            Dim SoftTokenEntry As DirectoryEntry = Nothing

            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"

            ' CreationMode forces creation here, and through this property also for the SoftToken
            ' setter that calls it.
            If CreationMode = True Then
                DoCreate = True
            End If
            If DoCreate = False Then
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If

            If Trim(PartitionPath) <> "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            If ADPassword <> "" And ADUsername <> "" Then
                _user = ADUsername
                _pass = ADPassword
            Else

                If _user <> "" And _pass <> "" Then
                    ADUsername = _user
                    ADPassword = _pass
                End If

            End If


            If PartitionPath <> "" And _defaultNamingContext <> "" Then

                ' The container path is OU=SoftToken followed by the partition and naming context
                ' on the cached server.
                LDAPPath = "LDAP://" & _ADServer & "/OU=SoftToken," & PartitionPath & "," & _defaultNamingContext


                Err.Clear()
                If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                    eSoftToken = New DirectoryEntry(LDAPPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                Else
                    eSoftToken = New DirectoryEntry(LDAPPath)
                End If

                newName = ""
                newName = eSoftToken.Name
                ' An empty name or an error from the first bind closes the entry and repeats the
                ' same kind of bind once.
                If eSoftToken Is Nothing Or newName = "" Or Err.Number <> 0 Then

                    newName = ""

                    eSoftToken.Close()
                    eSoftToken = Nothing
                    Err.Clear()

                    If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                        eSoftToken = New DirectoryEntry(LDAPPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                    Else
                        eSoftToken = New DirectoryEntry(LDAPPath)
                    End If

                    newName = ""

                    newName = eSoftToken.Name
                End If
                ' When the last Name read raised, the Else branch tries once more without
                ' credentials; otherwise the bound entry is accepted if its name is non-empty.
                If Err.Number = 0 Then

                    If eSoftToken Is Nothing Then
                        Err.Clear()
                        eSoftToken = New DirectoryEntry(LDAPPath)
                        If Err.Number = 0 Then
                            If eSoftToken Is Nothing Then
                                'do nothing ?!
                            Else

                                Err.Clear()
                                newName = eSoftToken.Name

                                If newName <> "" And Err.Number = 0 Then
                                    returnvalue = True
                                    SoftTokenEntry = eSoftToken
                                End If

                            End If
                        End If
                    Else
                        Err.Clear()
                        newName = eSoftToken.Name
                        If newName <> "" And Err.Number = 0 Then
                            returnvalue = True
                            SoftTokenEntry = eSoftToken
                        End If

                    End If

                Else

                    Err.Clear()
                    eSoftToken = New DirectoryEntry(LDAPPath)
                    If Err.Number = 0 Then
                        If eSoftToken Is Nothing Then
                            GoTo final
                        Else

                            Err.Clear()
                            newName = eSoftToken.Name
                            If newName <> "" And Err.Number = 0 Then
                                returnvalue = True
                                SoftTokenEntry = eSoftToken
                            End If

                        End If
                    End If
                End If

            End If

' Reached with returnvalue still False whenever no bind produced a name; creation then happens
' only when DoCreate is set.
final:

            If returnvalue = False And DoCreate = True Then

                newName = ""
                ' The partition is looked up first; if that fails, CreateApplicationPartition runs
                ' and the lookup repeats, so a missing partition and a missing OU can both be
                ' created in one call.
                retentry = SelravioPartition(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)

                Err.Clear()
                newName = retentry.Name

                If retentry Is Nothing Or Err.Number <> 0 Or newName = "" Then

                    If DoCreate = True Then

                        CreateApplicationPartition(DCADsPath, PartitionPath, "Selravio AD Partition", ADUsername, ADPassword)

                        retentry = Nothing
                        Err.Clear()
                        retentry = SelravioPartition(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)

                        Err.Clear()
                    End If
                End If

                newName = ""

                Err.Clear()
                newName = retentry.Name

                If retentry Is Nothing Or Err.Number <> 0 Or newName = "" Then
                    'do nothing ?!
                Else

                    SofttokenJustCreated = False

                    ' The OU is committed bare first and then receives its descriptive attributes
                    ' in a second commit.
                    eSoftToken = retentry.Children.Add("OU=SoftToken", "organizationalUnit")
                    eSoftToken.CommitChanges()
                    eSoftToken.Properties("instanceType").Value = DS_INSTANCETYPE_NC_IS_WRITEABLE Or 1
                    eSoftToken.Properties("description").Value = "Selravio Soft Token Store"
                    eSoftToken.Properties("instanceType").Value = DS_INSTANCETYPE_NC_IS_WRITEABLE Or 1
                    eSoftToken.InvokeSet("description", {"Selravio Soft Token Store"})
                    eSoftToken.InvokeSet("adminDescription", {"Selravio Soft Token Store"})
                    eSoftToken.InvokeSet("adminDisplayName", {"Selravio Soft Token Store"})
                    eSoftToken.CommitChanges()

                    ChangePermsEveryone(eSoftToken)

                    ChangePermsEveryone(eSoftToken)

                    ' Tells the SoftToken setter that the OU was created in this call, so that it
                    ' applies permissions to the container again.
                    SofttokenJustCreated = True

                    SoftTokenEntry = eSoftToken

                    eSoftToken.Close()
                    eSoftToken = Nothing

                End If
            Else

                ' Runs when a bind already succeeded or DoCreate is off; the OU is bound afresh
                ' and returned whenever the Name read raises no error, without checking that the
                ' name is non-empty.
                eSoftToken = Nothing

                Err.Clear()

                If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                    eSoftToken = New DirectoryEntry(LDAPPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                Else
                    eSoftToken = New DirectoryEntry(LDAPPath)
                End If

                newName = eSoftToken.Name
                If eSoftToken Is Nothing Or Err.Number <> 0 Then
                    'do nothing ?!
                Else

                    returnvalue = True
                    SoftTokenEntry = eSoftToken
                End If
            End If


            Err.Clear()
            SoftTokenObject = SoftTokenEntry
        End Get
    End Property
    ''' <summary>
    ''' Binds the partition root with the stored or passed credentials; if that fails and DoCreate
    ''' is set, it calls CreateApplicationPartition and binds once more, and otherwise returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property SelravioPartition( _
            Optional ByVal DCADsPath As String = "", _
            Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
            Optional ByVal ADUsername As String = "", _
            Optional ByVal ADPassword As String = "", _
            Optional ByVal DoCreate As Boolean = False _
            ) As DirectoryEntry Implements iADSIEditor.SelravioPartition
        Get
            On Error Resume Next
            Dim Root As DirectoryEntry = Nothing
            Dim retschema As DirectoryEntry = Nothing
            Dim newName As String = ""
            ' LDAPPath starts as the DCADsPath argument, so a caller-supplied path is itself bound
            ' as the partition root; only an empty argument leads to the path built from server,
            ' partition and naming context.
            Dim LDAPPath As String = DCADsPath

            Dim tmpPath As String = ""

            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"

            If DoCreate = False Then
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If

            If ADPassword <> "" And ADUsername <> "" Then
                _user = ADUsername
                _pass = ADPassword
            Else

                If _user <> "" And _pass <> "" Then
                    ADUsername = _user
                    ADPassword = _pass
                End If

            End If

            GetRootDSE()

            If Trim(DCADsPath) = "" Then
                If _defaultNamingContext <> "" And _ADServer <> "" Then
                    DCADsPath = "LDAP://" & _ADServer & "/" & _defaultNamingContext
                End If
            End If

            If Trim(DCADsPath) <> "" And Trim(PartitionPath) <> "" Then

                If Trim(PartitionPath) <> "" Then
                    If InStr(PartitionPath, "=") = 0 Then
                        PartitionPath = "DC=" & Trim(PartitionPath)
                    End If
                End If

                If Trim(LDAPPath) = "" And _ADServer <> "" And _defaultNamingContext <> "" Then
                    ' Partition DC=P with naming context DC=corp,DC=local gives the path
                    ' DC=P,DC=corp,DC=local on the cached server.
                    LDAPPath = "LDAP://" & _ADServer & "/" & PartitionPath & "," & _defaultNamingContext
                End If

                If Trim(ADUsername) = "" Or Trim(ADPassword) = "" Then
                    If Trim(_user) <> "" And Trim(_pass) <> "" Then
                        ADUsername = _user
                        ADPassword = _pass
                    End If
                End If
                If Trim(ADUsername) <> "" And Trim(ADPassword) <> "" Then
                    _user = ADUsername
                    _pass = ADPassword
                End If


                Err.Clear()
                If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                    Root = New DirectoryEntry(LDAPPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                Else
                    Root = New DirectoryEntry(LDAPPath)
                End If

                Err.Clear()
                tmpPath = Trim(Root.Name)


                ' A missing entry, an empty name or a bind error all count as absent; with
                ' DoCreate the partition is created and bound again, and the result is set only
                ' when that second bind raises no error.
                If Root Is Nothing Or tmpPath = "" Or Err.Number <> 0 Then

                    If DoCreate = True Then

                        Root = Nothing
                        CreateApplicationPartition(DCADsPath, PartitionPath, "", ADUsername, ADPassword)

                        Err.Clear()
                        If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                            Root = New DirectoryEntry(LDAPPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                        Else
                            Root = New DirectoryEntry(LDAPPath)
                        End If

                        tmpPath = Trim(Root.Name)

                        If Root Is Nothing Or Trim(tmpPath) = "" Then
                            'error
                        Else
                            If Err.Number = 0 Then
                                _PartitionExists = True
                                retschema = Root
                            End If
                        End If
                    End If

                    Err.Clear()
                Else

                    ' A bound entry with a non-empty name is returned as long as no error is
                    ' pending from the Name read.
                    If Err.Number = 0 Then
                        retschema = Root
                        _PartitionExists = True
                    Else

                        If DoCreate = True Then

                            Root = Nothing
                            CreateApplicationPartition(DCADsPath, PartitionPath, "", ADUsername, ADPassword)

                            Err.Clear()

                            If Trim(ADPassword) <> "" And Trim(ADUsername) <> "" Then
                                Root = New DirectoryEntry(LDAPPath, ADUsername, ADPassword, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                            Else
                                Root = New DirectoryEntry(LDAPPath)
                            End If

                            tmpPath = Trim(Root.Name)

                            If Root Is Nothing Or Trim(tmpPath) = "" Then
                                'do nothing ?!
                            Else
                                If Err.Number = 0 Then
                                    _PartitionExists = True
                                    retschema = Root
                                End If
                            End If
                        End If ' docreate, again end

                        Err.Clear()
                    End If

                End If

            End If


            Err.Clear()
            SelravioPartition = retschema
        End Get
    End Property 'selravio partition


    ''' <summary>
    ''' Returns the CN=Configuration container inside the partition, bound with the stored
    ''' credentials; when it can't be bound, it is created under the partition entry.
    ''' </summary>
    Public ReadOnly Property ConfigurationObject( _
            Optional ByVal DCADsPath As String = "", _
            Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
            Optional ByVal ADUsername As String = "", _
            Optional ByVal ADPassword As String = "", _
            Optional ByVal DoCreate As Boolean = False _
            ) As DirectoryEntry Implements iADSIEditor.ConfigurationObject
        Get
            On Error Resume Next
            Dim Root As DirectoryEntry = Nothing
            Dim newName As String = ""
            Dim schemaRequest As String = ""
            Dim schemaDescription As String = "Default location for storage of Selravio configuration data"
            Dim schemaDisplayName As String = "Selravio Configuration"


            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"


            If CreationMode = True Then
                DoCreate = True
            End If
            If DoCreate = False Then
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If

            If Trim(PartitionPath) <> "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If


                If ADPassword <> "" And ADUsername <> "" Then
                    _user = ADUsername
                    _pass = ADPassword
                Else

                    If _user <> "" And _pass <> "" Then
                        ADUsername = _user
                        ADPassword = _pass
                    End If

                End If


                GetRootDSE()

                If Trim(_ADServer) <> "" And Trim(_defaultNamingContext) <> "" Then

                    ' The container path is CN=Configuration followed by the partition and naming
                    ' context on the cached server.
                    schemaRequest = "LDAP://" & _ADServer & "/CN=Configuration," & PartitionPath & "," & _defaultNamingContext


                    Err.Clear()
                    If Trim(_user) <> "" And Trim(_pass) <> "" Then
                        Root = New DirectoryEntry(schemaRequest, _user, _pass, AuthenticationTypes.Secure Or AuthenticationTypes.Delegation)
                    Else
                        Root = New DirectoryEntry(schemaRequest)
                    End If

                    newName = Root.Name

                    If Root Is Nothing Or Err.Number <> 0 Or Trim(newName) = "" Then

                        ' DoCreate is set unconditionally here, so a container that can't be bound
                        ' is always created, whatever the argument or ForceCreate say.
                        DoCreate = True 

                        If DoCreate = True Then

                            Root.Close()
                            Root = Nothing
                            Err.Clear()

                            ' The partition entry is fetched only while the cache field is empty,
                            ' so later calls on the instance reuse it.
                            If _SelravioPartition Is Nothing Then
                                _SelravioPartition = SelravioPartition(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
                            End If

                            If _SelravioPartition Is Nothing Then
                                ' If the partition still can't be obtained, it is created here,
                                ' but the cache field stays Nothing, so the container is only
                                ' added on a later call whose partition lookup succeeds.
                                CreateApplicationPartition(DCADsPath, PartitionPath, "Selravio AD Partition", ADUsername, ADPassword)
                            End If

                            If _SelravioPartition Is Nothing Then
                                'nothing
                            Else

                                Err.Clear()

                                If _SelravioPartition.Name <> "" Then
                                    If Err.Number = 0 Then

                                        Root.Close()
                                        Root = Nothing

                                        ' The container's description and display names are set
                                        ' before its single commit.
                                        Root = _SelravioPartition.Children.Add("CN=Configuration", "container")
                                        Root.InvokeSet("description", {schemaDescription})
                                        Root.InvokeSet("adminDescription", {schemaDescription})
                                        Root.InvokeSet("adminDisplayName", {schemaDisplayName})
                                        Root.InvokeSet("displayName", {schemaDisplayName})
                                        Root.InvokeSet("displayNamePrintable", {schemaDisplayName})
                                        Root.CommitChanges()

                                        ' The new entry is returned and then closed, so the caller
                                        ' gets a closed DirectoryEntry.
                                        ConfigurationObject = Root

                                        Root.Close()
                                        Root = Nothing
                                    End If
                                End If
                            End If

                        End If

                        Err.Clear()
                    Else
                        ConfigurationObject = Root
                        Err.Clear()
                    End If

                End If

            End If

            Err.Clear()
        End Get
    End Property 'configuration


    ''' <summary>
    ''' Finds the token classSchema object in the schema naming context and creates it when allowed;
    ''' the blob attribute must exist first, because the class lists it as an optional attribute.
    ''' </summary>
    Public ReadOnly Property AD_Class( _
            ByVal Classi As SelravioSchemaClass, _
            Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
            Optional ByVal ADUsername As String = "", _
            Optional ByVal ADPassword As String = "", _
            Optional ByVal DoCreate As Boolean = False _
            ) As DirectoryEntry Implements iADSIEditor.AD_Class
        Get
            On Error Resume Next
            Dim aSchemaAttr As SelravioSchemaAttributes
            Dim Root2 As DirectoryEntry = Nothing
            Dim schemaRequest As String = ""
            Dim schemaAttribute As DirectoryEntry = Nothing
            Dim schematree As DirectoryEntry = Nothing
            Dim schemaLocation As String = ""
            Dim schemaClassName As String = ""
            Dim schemaClass As DirectoryEntry = Nothing
            Dim schemaClassID As String = ""
            Dim schemaClassExists As Boolean = False
            Dim schemaRet As DirectoryEntry = Nothing
            Dim newName As String = ""
            Dim schemaWriteable As Boolean = False
            Dim tmpPath As String = ""
            Dim returnValue As DirectoryEntry = Nothing

            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"

            If CreationMode = True Then
                DoCreate = True
            End If
            
            If DoCreate = False Then
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If

            If ADPassword <> "" And ADUsername <> "" Then
                _user = ADUsername
                _pass = ADPassword
            Else

                If _user <> "" And _pass <> "" Then
                    ADUsername = _user
                    ADPassword = _pass
                End If

            End If

            GetRootDSE()

            ' Only CredentialSoftToken is handled; any other value leaves the class name empty,
            ' and the property returns Nothing.
            Select Case Classi
                Case SelravioSchemaClass.CredentialSoftToken
                    schemaClassName = TokenClass
                    aSchemaAttr = SelravioSchemaAttributes.CredentialBlog
                    ' The attribute is resolved, and created if allowed, before the class; if it
                    ' can't be obtained, the class is neither looked up nor created.
                    schemaAttribute = AD_Attribute(aSchemaAttr, PartitionPath, ADUsername, ADPassword, DoCreate)
                    schemaClassID = Selravio_OID & ".1.4"
            End Select

            If Trim(schemaClassName) <> "" And Trim(schemaClassID) <> "" Then
                Err.Clear()
                newName = schemaAttribute.Name
                If schemaAttribute Is Nothing Or Err.Number <> 0 Or newName = "" Then
                Else
                    schematree = Nothing
                    Err.Clear()
                    ' RootDSE on the cached server supplies schemaNamingContext, the container
                    ' that holds every class and attribute definition.
                    schematree = New DirectoryEntry("LDAP://" & _ADServer & "/RootDSE", _user, _pass)
                    schemaLocation = schematree.Properties("schemaNamingContext").Value.ToString()
                    If schematree Is Nothing Or Err.Number <> 0 Then
                    Else
                        If Trim(schemaLocation) <> "" Then
                            'secondary session. fetch the location only if primary returned great results.
                            Root2 = Nothing
                            Err.Clear()
                            If Trim(_user) <> "" And Trim(_pass) <> "" Then
                                Root2 = New DirectoryEntry("LDAP://" & _ADServer & "/" & schemaLocation, _user, _pass)
                            Else
                                Root2 = New DirectoryEntry("LDAP://" & _ADServer & "/" & schemaLocation)
                            End If
                            If Root2 Is Nothing Or Err.Number <> 0 Then
                            Else
                                'secondary session returned with no errors, so
                                'create a new third directory entry here.
                                schemaRequest = "CN=" & schemaClassName

                                Err.Clear()
                                tmpPath = ("LDAP://" & _ADServer & "/" & schemaRequest & "," & schemaLocation)
                                If Trim(_user) <> "" And Trim(_pass) <> "" Then
                                    schemaRet = New DirectoryEntry(tmpPath, _user, _pass)
                                Else
                                    schemaRet = New DirectoryEntry(tmpPath)
                                End If

                                newName = ""
                                newName = schemaRet.Name
                                If schemaRet Is Nothing Or Err.Number <> 0 Or newName = "" Then
                                    'do nothing ?!
                                Else
                                    If schemaWriteable = True Then
                                        Root2.Children.Remove(schemaRet)
                                        Root2.CommitChanges()
                                        schematree.Properties("schemaUpdateNow").Value = 1
                                        schematree.CommitChanges()
                                        schemaClassExists = False
                                    Else
                                        ' An existing class definition is returned as it is, and
                                        ' creation is skipped.
                                        schemaClassExists = True
                                        returnValue = schemaRet
                                    End If
                                End If

                                Err.Clear()

                                ' Creation happens only when the class was not found and DoCreate
                                ' or CreationMode is on.
                                If schemaClassExists = False And DoCreate = True Then
                                    schemaClass = Root2.Children.Add(schemaRequest, "classSchema")

                                    schemaClass.Properties("instanceType").Add(DS_INSTANCETYPE_NC_IS_WRITEABLE)
                                    schemaClass.Properties("subClassOf").Add("top")
                                    schemaClass.Properties("governsID").Add(schemaClassID)
                                    schemaClass.Properties("rDNAttID").Add("cn")
                                    schemaClass.Properties("showInAdvancedViewOnly").Add(True)
                                    schemaClass.Properties("adminDisplayName").Add(schemaClassName)
                                    schemaClass.Properties("adminDescription").Add(schemaClassName)
                                    ' objectClassCategory 1 makes this a structural class, and
                                    ' systemPossSuperiors lets its instances live under
                                    ' organizational units and domainDNS objects.
                                    schemaClass.Properties("objectClassCategory").Add(1)
                                    schemaClass.Properties("lDAPDisplayName").Add(schemaClassName)
                                    schemaClass.Properties("name").Add(schemaClassName)
                                    schemaClass.Properties("systemOnly").Add(False)
                                    schemaClass.Properties("systemPossSuperiors").AddRange({"organizationalUnit", "domainDNS"})
                                    schemaClass.Properties("mayContain").Add(TokenValue)

                                    ' In this SDDL default descriptor, Domain Admins (DA) and
                                    ' Local System (SY) get broad rights and Authenticated Users
                                    ' (AU) get read and list rights on new instances.
                                    schemaClass.Properties("defaultSecurityDescriptor").Add("D:(A;;RPWPCRCCDCLCLORCWOWDSDDTSW;;;DA)" & "(A;;RPWPCRCCDCLCLORCWOWDSDDTSW;;;SY)" & "(A;;RPLCLORC;;;AU)")
                                    schemaClass.Properties("systemFlags").Add(16)
                                    schemaClass.Properties("defaultHidingValue").Add(False)
                                    schemaClass.Properties("objectCategory").Add("CN=Class-Schema," & schemaLocation)
                                    schemaClass.Properties("defaultObjectCategory").Add("CN=" & schemaClassName & "," & schemaLocation)

                                    ' The class is committed only when none of the Add calls
                                    ' raised; writing schemaUpdateNow on RootDSE then makes the
                                    ' domain controller reload its schema cache, so the class can
                                    ' be used at once.
                                    If Err.Number = 0 Then
                                        schemaClass.CommitChanges()
                                        schematree.Properties("schemaUpdateNow").Value = 1
                                        schematree.CommitChanges()
                                        returnValue = schemaClass
                                    End If
                                End If ' endcreate
                            End If 'secondary session error check
                        End If 'have schema location ?
                    End If 'primary session error check
                End If 'primary session error check

            End If 'the given schema class name

            Err.Clear()
            AD_Class = returnValue
        End Get

    End Property


    ''' <summary>
    ''' Finds or creates the single-valued blob attribute in the schema; without a stored credential
    ''' pair, a server and a known attribute it returns Nothing.
    ''' </summary>
    Public ReadOnly Property AD_Attribute( _
            ByVal Attri As SelravioSchemaAttributes, _
            Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
            Optional ByVal ADUsername As String = "", _
            Optional ByVal ADPassword As String = "", _
            Optional ByVal DoCreate As Boolean = False _
            ) As DirectoryEntry Implements iADSIEditor.AD_Attribute
        Get
            On Error Resume Next
            Dim ldapDisplayName As String = ""
            Dim schemaAttribute As DirectoryEntry = Nothing
            Dim oMSyntax As Integer = 0
            Dim attributeName As String = ""
            Dim attributeID As String = ""
            Dim schematree As DirectoryEntry = Nothing
            Dim schemaLocation As String = ""
            Dim Root As DirectoryEntry = Nothing
            Dim newName As String = ""
            Dim schemaAbort As Boolean = False
            Dim schemaRet As DirectoryEntry = Nothing
            Dim schemaRequest As String = ""
            Dim returnValue As DirectoryEntry = Nothing

            If Trim(PartitionPath) = "" Then PartitionPath = "DC=SelravioPartition"

            If CreationMode = True Then
                DoCreate = True
            End If


            If DoCreate = False Then
                If Trim(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then DoCreate = True
                End If
                Err.Clear()
            End If

            If ADPassword <> "" And ADUsername <> "" Then
                _user = ADUsername
                _pass = ADPassword
            Else

                If _user <> "" And _pass <> "" Then
                    ADUsername = _user
                    ADPassword = _pass
                End If

            End If


            GetRootDSE()

            Select Case Attri
                Case SelravioSchemaAttributes.CredentialBlog
                    attributeName = TokenValue
                    ldapDisplayName = TokenValue
                    attributeID = Selravio_OID & ".2.2"
                    oMSyntax = 4
            End Select

            ' Unlike AD_Class, this requires a stored credential pair: with _user or _pass empty,
            ' nothing is looked up or created.
            If _user <> "" And _pass <> "" And _ADServer <> "" And attributeName <> "" And attributeID <> "" Then
                schematree = Nothing
                Err.Clear()
                schematree = New DirectoryEntry("LDAP://" & _ADServer & "/RootDSE", _user, _pass)

                If schematree Is Nothing Or Err.Number <> 0 Then
                    Return returnValue
                Else
                    ' The schema naming context from RootDSE locates the attribute definitions,
                    ' and the definition is looked up as CN=<attribute name> beneath it.
                    schemaLocation = schematree.Properties("schemaNamingContext").Value.ToString()
                    If Trim(schemaLocation) <> "" Then
                        Root = Nothing
                        Err.Clear()
                        Root = New DirectoryEntry("LDAP://" & _ADServer & "/" & schemaLocation, _user, _pass)

                        If Root Is Nothing Or Err.Number <> 0 Then
                            Return returnValue
                        Else
                            'second open session successfull! so
                            'create a new entry class for schema extension
                            schemaAttribute = Nothing
                            schemaRequest = "CN=" & attributeName
                            schemaAbort = False


                            Err.Clear()

                            If Trim(_user) <> "" And Trim(_pass) <> "" Then
                                schemaRet = New DirectoryEntry("LDAP://" & _ADServer & "/" & schemaRequest & "," & schemaLocation, _user, _pass)
                            Else
                                schemaRet = New DirectoryEntry("LDAP://" & _ADServer & "/" & schemaRequest & "," & schemaLocation)
                            End If

                            newName = Trim(schemaRet.Name)
                            If schemaRet Is Nothing Or Err.Number <> 0 Or newName = "" Then
                                'do nothing ?!
                            Else
                                'first catch session. so far, the schema does exist!
                                returnValue = schemaRet
                                ' An existing attribute is returned unchanged, and the flag stops
                                ' creation.
                                schemaAbort = True
                            End If

                            If schemaAbort = False And DoCreate = True Then
                                Err.Clear()

                                schemaAttribute = Root.Children.Add(schemaRequest, "attributeSchema")

                                If schemaAttribute Is Nothing Or Err.Number <> 0 Then
                                    'unexpected error to class add: returnvalue! (schemaabort)
                                    Return returnValue
                                Else
                                    schemaAttribute.Properties("instanceType").Add(DS_INSTANCETYPE_NC_IS_WRITEABLE)
                                    schemaAttribute.Properties("attributeID").Add(attributeID)
                                    schemaAttribute.Properties("attributeSyntax").Add("2.5.5.10") 'was "2.5.5.12" : unicode string
                                    ' Single-valued, so each token entry holds exactly one blob,
                                    ' which SoftToken replaces as a whole.
                                    schemaAttribute.Properties("isSingleValued").Add(True)
                                    schemaAttribute.Properties("showInAdvancedViewOnly").Add(True)
                                    schemaAttribute.Properties("adminDisplayName").Add(attributeName)
                                    schemaAttribute.Properties("adminDescription").Add(attributeName)
                                    schemaAttribute.Properties("oMSyntax").Add(oMSyntax)
                                    schemaAttribute.Properties("searchFlags").Add(0)
                                    schemaAttribute.Properties("lDAPDisplayName").Add(ldapDisplayName)
                                    schemaAttribute.Properties("name").Add(attributeName)
                                    schemaAttribute.Properties("systemOnly").Add(False)
                                    schemaAttribute.Properties("systemFlags").Add(16)
                                    schemaAttribute.Properties("objectCategory").Add("CN=Attribute-Schema," & schemaLocation)

                                    Err.Clear()

                                    ' After a clean commit, schemaUpdateNow makes the new
                                    ' attribute usable at once; a failed commit leaves the result
                                    ' Nothing.
                                    schemaAttribute.CommitChanges()

                                    If Err.Number = 0 Then
                                        returnValue = schemaAttribute
                                        schematree.Properties("schemaUpdateNow").Value = 1
                                        schematree.CommitChanges()
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            Return returnValue
        End Get

    End Property

    Public ReadOnly Property Info() As Integer Implements iADSIEditor.Info
        Get
            On Error Resume Next
            ' Returns the constant 1, a positive value for any caller that can reach the object at
            ' all.
            Info = 1
        End Get
    End Property


    ''' <summary>
    ''' Each enum has a single member, and AD_Attribute and AD_Class each handle it in a Select; a
    ''' new member needs its own Case there or those properties return Nothing.
    ''' </summary>
    Public Enum SelravioSchemaAttributes
        CredentialBlog

    End Enum
    Public Enum SelravioSchemaClass
        CredentialSoftToken

    End Enum
End Class
End Namespace
