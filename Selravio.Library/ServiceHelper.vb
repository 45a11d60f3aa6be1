Imports System.DirectoryServices

''' <summary>
''' The registry, language, card reader and domain account helpers of the programs that work for
''' the Selravio service.
''' </summary>
Public Class ServiceHelper

    Public Enum BitHives
        Bit32
        Bit64
    End Enum

    Public Shared Function RegRead(ByVal Path As String, Optional ByVal Hive As BitHives = BitHives.Bit32) As String
        Return Helpers.RegistryRW_STR(Path, False, Hive = BitHives.Bit64)
    End Function

    Public Shared Sub RegWrite(ByVal Path As String, ByVal Value As String, Optional ByVal Hive As BitHives = BitHives.Bit32, Optional ByVal CreateKey As Boolean = True)
        Helpers.RegistryRW_STR(Path, True, Hive = BitHives.Bit64) = Value
    End Sub

    ''' <summary>Sets the user's language from the user's UI culture where none is set.</summary>
    Public Shared Sub FixLanguage()
        If Trim(RegRead("HKCU\Software\Selravio\PDF\language")) = "" Then
            RegWrite("HKCU\Software\Selravio\PDF\language", Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName)
        End If
    End Sub

    ''' <summary>The machine's standard logon domain (Winlogon's DefaultDomainName, else the user's domain).</summary>
    Public Shared ReadOnly Property StandardLoginDomain() As String
        Get
            Dim d As String = RegRead("HKLM\Software\Microsoft\Windows NT\CurrentVersion\Winlogon\DefaultDomainName")
            If d = "" Then d = Environment.UserDomainName
            Return d
        End Get
    End Property

    ''' <summary>The index of the first reader that holds an i2c card; -1 for none.</summary>
    Public Shared Function CardReaderWithI2c() As Integer
        Try
            Dim provider As Object = CreateObject("SelravioCredentials.Provider")
            For i As Integer = 0 To provider.ReaderCount - 1
                If provider.SmartCardNumber(i) <> "" Then Return i
            Next
        Catch
        End Try
        Return -1
    End Function

    ''' <summary>Whether the domain accepts the user's password: a bind with the user's credentials.</summary>
    Public Shared Function ValidateUser(ByVal Password As String, ByVal User As String, ByVal Domain As String) As Boolean
        Try
            Using entry As New DirectoryEntry("LDAP://" & Domain & "/RootDSE", Domain & "\" & User, Password)
                Return entry.Properties("defaultNamingContext").Value IsNot Nothing
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Whether the account must change its password at the next logon (pwdLastSet is 0).</summary>
    Public Shared Function MustChangePassword(ByVal User As String, ByVal Domain As String) As Boolean
        Try
            Dim context As String = New DirectoryEntry("LDAP://" & Domain & "/RootDSE").Properties("defaultNamingContext").Value
            Using entry As New DirectoryEntry("LDAP://" & Domain & "/CN=" & User & ",CN=Users," & context)
                Return CStr(entry.Properties("pwdLastSet").Value) = "0"
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Function IsSystem() As Boolean
        Return Security.Principal.WindowsIdentity.GetCurrent().IsSystem
    End Function

End Class
