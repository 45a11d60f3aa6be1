Imports System.Security.Cryptography.X509Certificates

Namespace ADSIEdit
''' <summary>Checks a certificate through its chain.</summary>
Public Class PlainHelper

    ''' <summary>
    ''' Builds the certificate's chain with revocation checking and reports what it finds; True
    ''' when the certificate is revoked, expired or badly signed.
    ''' </summary>
    Public Shared Function IsCertificateRevoked(ByVal CertBytes As Byte(), Optional ByVal TestEndCertOnly As Boolean = False, Optional ByRef IsRevoked As Boolean = False, Optional ByRef StatusUnknown As Boolean = False, Optional ByRef isExpired As Boolean = False, Optional ByRef InvalidSignature As Boolean = False) As Boolean
        Dim chain As New X509Chain()
        chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
        chain.ChainPolicy.RevocationFlag = If(TestEndCertOnly, X509RevocationFlag.EndCertificateOnly, X509RevocationFlag.EntireChain)
        chain.Build(New X509Certificate2(CertBytes))
        For Each status As X509ChainStatus In chain.ChainStatus
            Select Case status.Status
                Case X509ChainStatusFlags.Revoked : IsRevoked = True
                Case X509ChainStatusFlags.RevocationStatusUnknown, X509ChainStatusFlags.OfflineRevocation : StatusUnknown = True
                Case X509ChainStatusFlags.NotTimeValid : isExpired = True
                Case X509ChainStatusFlags.NotSignatureValid : InvalidSignature = True
            End Select
        Next
        Return IsRevoked Or isExpired Or InvalidSignature
    End Function

End Class

''' <summary>Hides and shows tab pages, which a TabControl can only do by taking them out.</summary>
Public Class clsTabManager

    Public Sub SetInvisible(ByVal Page As TabPage)
        Dim tabs As TabControl = TryCast(Page.Parent, TabControl)
        If tabs IsNot Nothing Then tabs.TabPages.Remove(Page)
    End Sub

End Class
End Namespace
