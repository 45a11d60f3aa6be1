''' <summary>
''' The active session. There is no Terminal Services API here: the active session is that of the
''' current process's user.
''' </summary>
Public Class WtsApi

    Public Class WtsSession
        Public UserName As String = ""
        Public UserDomain As String = ""
        Public SessionId As Integer = 0
    End Class

    Public Shared Function GetActiveSession() As WtsSession
        Return New WtsSession With {.UserName = Environment.UserName, .UserDomain = Environment.UserDomainName, .SessionId = Process.GetCurrentProcess().SessionId}
    End Function

End Class
