Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a fresh card folder for the card stand-in, and the catching of the
''' message boxes a window shows while a click runs.
''' </summary>
Public Module TestSupport

    ''' <summary>The service stand-in, serving its pipe on a thread of the test run.</summary>
    Public ReadOnly ServiceStarted As Boolean = StartService()

    Private Function StartService() As Boolean
        Call New Threading.Thread(AddressOf SelravioService.Service.Serve) With {.IsBackground = True}.Start()
        Return True
    End Function

    Public Function NewFolder() As String
        Dim f As String = IO.Path.Combine(IO.Path.GetTempPath(), "selravio-test-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(f)
        Return f
    End Function

    ''' <summary>Puts a card into reader n of a new (or the given) card folder.</summary>
    Public Function InsertCard(ByVal reader As Integer, ByVal lines As String, Optional ByVal folder As String = "") As String
        If folder = "" Then folder = NewFolder()
        For i As Integer = 0 To reader
            IO.Directory.CreateDirectory(IO.Path.Combine(folder, "reader" & i))
        Next
        IO.File.WriteAllText(IO.Path.Combine(folder, "reader" & reader, "card.ini"), lines.Replace(";", vbLf))
        Environment.SetEnvironmentVariable("SELRAVIO_CARDS", folder)
        Return folder
    End Function

    ''' <summary>
    ''' Runs the action and answers "caption|message" of each message box it showed, closing them.
    ''' </summary>
    Public Function MessageBoxes(ByVal action As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.GetType().Name = "MessageBoxForm" Then
                                           Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                                           seen.Add(f.Text & "|" & CStr(text))
                                           f.Close()
                                       ElseIf f.Modal Then
                                           seen.Add(f.Text)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
        Return seen
    End Function

    ''' <summary>Makes a self-signed certificate file with openssl, e.g. subject "/DC=CORP/CN=alice".</summary>
    Public Sub MakeCertificate(ByVal file As String, ByVal subject As String, Optional ByVal days As Integer = 365)
        Dim p = Process.Start(New ProcessStartInfo("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout /dev/null -subj """ & subject & """ -days " & days & " -outform DER -out """ & file & """") With {.UseShellExecute = False, .RedirectStandardError = True})
        p.StandardError.ReadToEnd()
        p.WaitForExit()
    End Sub

    ''' <summary>Points the data folder (logs, UserPass.ini) at a new folder.</summary>
    Public Function NewDataFolder() As String
        Dim f As String = NewFolder()
        Selravio.Library.Helpers.RegistryRW_STR("HKLM\Software\Selravio\Path") = f
        Return f
    End Function

    ''' <summary>Types a character into a box as the keyboard would: KeyPress, then the text if not handled.</summary>
    Public Sub TypeChar(ByVal box As TextBox, ByVal c As Char)
        Dim e As New KeyPressEventArgs(c)
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {e})
        If Not e.Handled Then box.AppendText(c)
    End Sub

End Module
