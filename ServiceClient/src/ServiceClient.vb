Imports System.Threading

''' <summary>
''' The start of ServiceClient and the state its reader monitors share: one ReaderMonitor a card
''' reader, each on a thread of its own, started again while no card has been found, until a
''' monitor sets UnloadServiceClient.
''' </summary>
Public Module ServiceClient

    Public Session_ID As Integer = 0
    Public CheckingForAdminCard As String = ""
    Public SplashUnload As Boolean = False
    Public StopClientReaderMonitor As Boolean = False
    Public UnloadServiceClient As Boolean = False
    Public FoundCard As String = ""
    ''' <summary>Per reader: "" while no monitor runs on it.</summary>
    Public MonClassThreads() As String = {}
    Public ClientReaderMonitorThreads As Integer = 0
    ''' <summary>The reader get_UCN reads on this thread; "" (Nothing) for none.</summary>
    <ThreadStatic> Public UCNCardReader As String

    Public Sub Main()
        Logge.LogFileName = "ServiceClient.log"
        Session_ID = Selravio.Library.WtsApi.GetActiveSession().SessionId
        Dim readers As Integer = CreateObject("SelravioCredentials.Provider").ReaderCount
        ReDim MonClassThreads(readers - 1)
        For r As Integer = 0 To readers - 1
            MonClassThreads(r) = ""
        Next
        Do Until UnloadServiceClient
            For r As Integer = 0 To readers - 1
                If MonClassThreads(r) = "" And Not UnloadServiceClient Then
                    MonClassThreads(r) = "running"
                    Interlocked.Increment(ClientReaderMonitorThreads)
                    Dim monitor As New ReaderMonitor(r)
                    Call New Thread(AddressOf monitor.MonitorReader) With {.IsBackground = True}.Start()
                End If
            Next
            Thread.Sleep(500)
        Loop
    End Sub

    ''' <summary>The i2c card ID stacked in the service for a user ("" for the session's user).</summary>
    Public Function get_Stack_i2c_ID(ByVal User As String) As String
        If User = "" Then
            Dim session As Selravio.Library.WtsApi.WtsSession = Selravio.Library.WtsApi.GetActiveSession()
            User = session.UserDomain & "\" & session.UserName
        End If
        Return PipeClient.Main("get:" & User & "_Stack_i2c")
    End Function

    ''' <summary>The ID (UCN) of the PKI card in this thread's reader UCNCardReader; "" for none.</summary>
    Public Function get_UCN(Optional ByVal FromCard As Boolean = True) As String
        Try
            If UCNCardReader = "" Then Return ""
            Return CreateObject("SelravioCredentials.Provider").UCN(CInt(UCNCardReader))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Ends the named program's processes in a session (-1: in every session).</summary>
    Public Sub StopAction(ByVal Session As Integer, ByVal ProgramName As String, ByVal Argument As String)
        For Each p As Process In Process.GetProcessesByName(ProgramName)
            Try
                If Session = -1 Or p.SessionId = Session Then p.Kill()
            Catch
            End Try
        Next
    End Sub

End Module

''' <summary>The card provider's calls that ServiceClient makes.</summary>
Public Class SelravioCOMWrapper
    Public Shared Function get_UserOfDefaultCertificate(ByVal Pin As String, ByVal Reader As Integer) As String
        Try
            Return CreateObject("SelravioCredentials.Provider").UserOfDefaultCertificate(Pin, Reader)
        Catch
            Return ""
        End Try
    End Function
End Class
