' Declares the contract of the directory editor: storing and reading credentials, checking
' certificates, creating an application partition, and reading, writing and tracking changes to
' token values kept under that partition. Many members share an optional tail of DC path,
' partition path, username, password and DoCreate, so a caller such as EasyADSIEditor can name
' only the token and rely on the defaults. AD_Class and AD_Attribute pick their entry through two
' types nested in ADSIEditor.
Imports System.DirectoryServices

Namespace ADSIEdit
''' <summary>
''' What ADSIEditor offers to the programs that create it by its ProgId.
''' </summary>
Public Interface iADSIEditor

    ''' <summary>
    ''' The encryption text is optional and has a fixed default, so callers can omit it.
    ''' </summary>
    Sub ReadUserNameAndPassword(Optional ByVal EncPassWord As String = "18149.39302.11463616.2376609!£$%^&*()_")

    ''' <summary>
    ''' Same signature as PlainHelper.IsCertificateRevoked. The ByRef flags carry the separate chain
    ''' findings back to the caller, while the return value summarises them.
    ''' </summary>
    Function IsCertificateRevoked(ByVal CertBytes As Byte(), Optional ByVal TestEndCertOnly As Boolean = False, Optional ByRef IsRevoked As Boolean = False, Optional ByRef StatusUnknown As Boolean = False, Optional ByRef isExpired As Boolean = False, Optional ByRef InvalidSignature As Boolean = False) As Boolean

    ''' <summary>
    ''' EasyADSIEditor always passes "" as EncPassWord here.
    ''' </summary>
    Sub SaveUserNameAndPassword(ByVal sUsername As String, ByVal sPassword As String, Optional ByVal EncPassWord As String = "")

    ''' <summary>
    ''' Unlike the token members, this takes a Description and no DoCreate flag.
    ''' </summary>
    Function CreateApplicationPartition(Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal Description As String = "Selravio AD Partition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "") As Boolean

    Property IniFile(Optional ByVal TokenID As String = "", Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As String

    ''' <summary>
    ''' EasyADSIEditor reads and writes token text through this, with an empty DCADsPath and the
    ''' default partition path, and passes its credentials and DoCreate through.
    ''' </summary>
    Property SoftTokenSTR(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False, Optional ByVal Description As String = "") As String

    ReadOnly Property SoftToken_uSNChanged(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As String

    ''' <summary>
    ''' Same parameters as SoftToken_uSNChanged; only the return type differs, ULong instead of
    ''' String.
    ''' </summary>
    ReadOnly Property SoftToken_uSN_Changed(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As ULong

    ReadOnly Property SoftTokenChanged(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As Date

    ''' <summary>
    ''' Same parameters as SoftTokenSTR, but the value is a Byte array rather than a String.
    ''' </summary>
    Property SoftToken(ByVal TokenID As String, Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False, Optional ByVal Description As String = "") As Byte()

    ''' <summary>
    ''' ByRef lets an implementation replace the caller's DirectoryEntry reference, not just change
    ''' the object.
    ''' </summary>
    Function ChangePermsEveryone(ByRef ADObject As DirectoryEntry) As Boolean

    ReadOnly Property SoftTokenObject(Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As DirectoryEntry

    ReadOnly Property SelravioPartition(Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As DirectoryEntry

    ReadOnly Property ConfigurationObject(Optional ByVal DCADsPath As String = "", Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As DirectoryEntry

    ''' <summary>
    ''' Unlike the container properties above, this and AD_Attribute take no DCADsPath.
    ''' </summary>
    ReadOnly Property AD_Class(ByVal Classi As ADSIEditor.SelravioSchemaClass, Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As DirectoryEntry

    ReadOnly Property AD_Attribute(ByVal Attri As ADSIEditor.SelravioSchemaAttributes, Optional ByVal PartitionPath As String = "DC=SelravioPartition", Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As DirectoryEntry

    ReadOnly Property Info() As Integer

End Interface
End Namespace
