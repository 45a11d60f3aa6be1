' Stand-in for the i2c card interface SelravioSync.SyncAPI of the maker, which can't be had here:
' it answers from the i2c card (Type=i2c) in a reader of the card provider's stand-in (see
' Provider.vb).
<ProgId("SelravioSync.SyncAPI")>
Public Class SyncAPI
    Inherits Provider

    Public Function UserAndDomainFromI2c(ByRef user As String, ByRef domain As String, ByVal reader As Integer) As Boolean
        If SmartCardNumber(reader) = "" Then Return False
        Dim card = ReadCard(CardIn(reader))
        user = Value(card, "User")
        domain = Value(card, "Domain")
        Return True
    End Function
End Class
