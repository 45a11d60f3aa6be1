' Part of the card provider's stand-in (see Provider.vb): a certificate on a card, as the
' provider hands it out, built on the .cer file in the card's folder.
Imports System.Security.Cryptography.X509Certificates

Public Class Certificate

    Public ReadOnly X509 As X509Certificate2
    Public ReadOnly Store As String

    Public Class KeyProvider
        Public ProviderName As String = "Selravio Cryptographic Provider"
    End Class

    Public Class EncodedData
        Public Value As String
    End Class

    Public Class KeyInfo
        Public EncodedKey As New EncodedData
    End Class

    Public PrivateKey As New KeyProvider
    Public publickey As New KeyInfo

    Public Sub New(ByVal certificate As X509Certificate2, ByVal folder As String)
        X509 = certificate
        Store = IO.Path.Combine(folder, "store.ini")
        publickey.EncodedKey.Value = Convert.ToBase64String(certificate.PublicKey.EncodedKeyValue.RawData)
    End Sub

    ''' <summary>0: the subject's simple name; 1: the issuer's.</summary>
    Public Function GetInfo(ByVal what As Integer) As String
        Return X509.GetNameInfo(X509NameType.SimpleName, what = 1)
    End Function

    ''' <summary>The certificate in Base64.</summary>
    Public Function Export(ByVal encoding As Integer) As String
        Return Convert.ToBase64String(X509.RawData)
    End Function

    Public ReadOnly Property SubjectName As String
        Get
            Return X509.Subject
        End Get
    End Property

    Public ReadOnly Property Thumbprint As String
        Get
            Return X509.Thumbprint
        End Get
    End Property

    Public ReadOnly Property serialnumber As String
        Get
            Return X509.SerialNumber
        End Get
    End Property

    Public ReadOnly Property ValidFromDate As Date
        Get
            Return X509.NotBefore
        End Get
    End Property

    Public ReadOnly Property ValidToDate As Date
        Get
            Return X509.NotAfter
        End Get
    End Property

    Public ReadOnly Property UniqueContainerName As String
        Get
            Return "selravio_" & X509.Thumbprint
        End Get
    End Property

End Class
