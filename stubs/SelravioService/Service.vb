' Stand-in for the Selravio service, which can't be had here: it serves the named pipe
' "Selravio" and keeps its key/value store in memory. Each connection brings one command,
' "add:key:value", "get:key" or "remove:key", and gets one line back (the value for get, "OK"
' otherwise). Started with a command as its argument, it sends that command to the running
' service and prints the answer, so a run can ask it what it holds.
Imports System.IO
Imports System.IO.Pipes

Public Module Service

    Private ReadOnly Store As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub Main(ByVal args As String())
        If args.Length = 0 Then
            Serve()
        Else
            Using pipe As New NamedPipeClientStream(".", "Selravio", PipeDirection.InOut)
                pipe.Connect(3000)
                Dim writer As New StreamWriter(pipe) With {.AutoFlush = True}
                writer.WriteLine(args(0))
                Console.WriteLine(New StreamReader(pipe).ReadLine())
            End Using
        End If
    End Sub

    Public Sub Serve()
        Using pipe As New NamedPipeServerStream("Selravio", PipeDirection.InOut, 1)
            Do
                pipe.WaitForConnection()
                Dim reader As New StreamReader(pipe)
                Dim writer As New StreamWriter(pipe) With {.AutoFlush = True}
                writer.WriteLine(Answer(If(reader.ReadLine(), "")))
                reader.ReadLine() ' until the client has read the answer and closed
                pipe.Disconnect()
            Loop
        End Using
    End Sub

    Public Function Answer(ByVal command As String) As String
        Dim parts() As String = command.Split({":"c}, 3)
        SyncLock Store
            Select Case parts(0).ToLowerInvariant()
                Case "add" : Store(parts(1)) = If(parts.Length > 2, parts(2), "")
                Case "remove" : Store.Remove(parts(1))
                Case "get" : Return If(Store.ContainsKey(parts(1)), Store(parts(1)), "")
            End Select
        End SyncLock
        Return "OK"
    End Function

End Module
