''' <summary>
''' Another program that creates ADSIEdit.ADSIEditor by its ProgId and calls what the window
''' doesn't: ADSIEditClient expired.cer current.cer path\of\file.ini
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim editor As Object = CreateObject("ADSIEdit.ADSIEditor")
        Dim expired As Boolean
        Console.WriteLine("expired certificate revoked: " & editor.IsCertificateRevoked(IO.File.ReadAllBytes(args(0)), False, False, False, expired) & ", expired: " & expired)
        Console.WriteLine("current certificate revoked: " & editor.IsCertificateRevoked(IO.File.ReadAllBytes(args(1))))
        editor.IniFile = args(2)
        Dim token As String = Split(Split(args(2), "\")(UBound(Split(args(2), "\"))), ".")(0)
        Console.WriteLine("IniFile(" & token & "): " & editor.IniFile(token))
        Console.WriteLine("SoftToken_uSNChanged: " & editor.SoftToken_uSNChanged(token))
        Console.WriteLine("SoftTokenChanged: " & editor.SoftTokenChanged(token))
    End Sub
End Module
