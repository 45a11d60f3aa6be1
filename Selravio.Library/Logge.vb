''' <summary>
''' The log of all parts. Each program names its file in LogFileName; the lines go into the
''' data folder (SelravioPath), one time-stamped line per call.
''' </summary>
Public Class Logge

    Public Shared LogFileName As String = "Selravio.log"

    Public Shared Sub logge(ByVal text As String)
        On Error Resume Next
        IO.Directory.CreateDirectory(Helpers.SelravioPath)
        IO.File.AppendAllText(IO.Path.Combine(Helpers.SelravioPath, LogFileName), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & text & vbCrLf)
        Err.Clear()
    End Sub

End Class
