''' <summary>
''' An INI file, read and written on the file itself: [Sektion] lines and Schlüssel=Wert lines.
''' Section and key names are matched without regard to case.
''' </summary>
Public Class INIDatei

    ''' <summary>
    ''' Only the path is kept, and each method below rereads the file from disk, so a change made by
    ''' one call is seen by the next.
    ''' </summary>
    Private ReadOnly Datei As String

    Public Sub New(ByVal Dateiname As String, Optional ByVal Verschluesselt As Boolean = False, Optional ByVal Unicode As Boolean = False, Optional ByVal Schluessel As Object = Nothing)
        Datei = Dateiname
    End Sub

    Private Function Zeilen() As List(Of String)
        ' A missing file reads as no lines, so WertLesen returns its default and WertSchreiben
        ' creates the file.
        If IO.File.Exists(Datei) Then Return IO.File.ReadAllLines(Datei).ToList()
        Return New List(Of String)
    End Function

    ''' <summary>The line index of the section's header, -1 where it isn't there.</summary>
    Private Shared Function SektionZeile(ByVal lines As List(Of String), ByVal Sektion As String) As Integer
        ' The first header that matches after trimming wins, so a repeated section's later copies
        ' are never reached.
        Return lines.FindIndex(Function(l) String.Equals(l.Trim(), "[" & Sektion & "]", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The line index of the key within the section, -1 where it isn't there.</summary>
    Private Shared Function SchluesselZeile(ByVal lines As List(Of String), ByVal Sektion As String, ByVal Schluessel As String) As Integer
        Dim i As Integer = SektionZeile(lines, Sektion)
        If i < 0 Then Return -1
        ' The scan stops at the next line starting with "[", so a key under a later section is not
        ' found; "  Sync = 1" matches key "sync".
        For i = i + 1 To lines.Count - 1
            Dim l As String = lines(i).Trim()
            If l.StartsWith("[") Then Exit For
            If l.Contains("=") AndAlso String.Equals(l.Substring(0, l.IndexOf("="c)).Trim(), Schluessel, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Public Function WertLesen(ByVal Sektion As String, ByVal Schluessel As String, Optional ByVal Standardwert As String = "", Optional ByVal Puffergroesse As Integer = 1024, Optional ByVal Reserviert As Object = Nothing, Optional ByVal Reserviert2 As String = "") As String
        Dim lines As List(Of String) = Zeilen()
        Dim i As Integer = SchluesselZeile(lines, Sektion, Schluessel)
        If i < 0 Then Return Standardwert
        ' The value is everything after the first "=", trimmed: "a=b=c" gives "b=c".
        Return lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
    End Function

    Public Sub WertSchreiben(ByVal Sektion As String, ByVal Schluessel As String, ByVal Wert As String, Optional ByVal Reserviert As String = "")
        Dim lines As List(Of String) = Zeilen()
        Dim i As Integer = SchluesselZeile(lines, Sektion, Schluessel)
        If i >= 0 Then
            ' The whole line is rebuilt, so the key takes the spelling passed in and loses any
            ' spacing around "=".
            lines(i) = Schluessel & "=" & Wert
        Else
            i = SektionZeile(lines, Sektion)
            ' A missing section is appended at the end; a new key always goes directly after its
            ' section header.
            If i < 0 Then
                lines.Add("[" & Sektion & "]")
                i = lines.Count - 1
            End If
            lines.Insert(i + 1, Schluessel & "=" & Wert)
        End If
        ' The whole file is rewritten on every call.
        IO.File.WriteAllLines(Datei, lines)
    End Sub

    Public Sub SchlüsselLöschen(ByVal Sektion As String, ByVal Schluessel As String)
        Dim lines As List(Of String) = Zeilen()
        Dim i As Integer = SchluesselZeile(lines, Sektion, Schluessel)
        ' When the key is absent the file is not rewritten.
        If i < 0 Then Exit Sub
        lines.RemoveAt(i)
        IO.File.WriteAllLines(Datei, lines)
    End Sub

End Class

''' <summary>Reads one INI value through INIDatei.</summary>
Public Class INIHandler
    Public Shared Function ReadValue(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String, Optional ByVal Size As Integer = 1024) As String
        Return New INIDatei(FileName).WertLesen(Section, Key, DefaultValue, Size)
    End Function
End Class
