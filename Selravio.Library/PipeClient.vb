Imports System.IO
Imports System.IO.Pipes

''' <summary>
''' The client of the Selravio service's named pipe "Selravio": one command a connection
''' ("add:key:value", "get:key", "remove:key"), one line of answer; "" where the service can't be
''' reached.
''' </summary>
Public Class PipeClient

    Public Shared Function Main(ByVal Command As String) As String
        Try
            Using pipe As New NamedPipeClientStream(".", "Selravio", PipeDirection.InOut)
                pipe.Connect(3000)
                Dim writer As New StreamWriter(pipe) With {.AutoFlush = True}
                writer.WriteLine(Command)
                Return If(New StreamReader(pipe).ReadLine(), "")
            End Using
        Catch
            Return ""
        End Try
    End Function

End Class
