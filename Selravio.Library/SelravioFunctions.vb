Imports Microsoft.Win32

Namespace Helpers

    ''' <summary>
    ''' The functions the windows call by their plain names: translation, logging, the card
    ''' provider's creation, the registry by path ("HKLM\Software\Selravio\AD\ForceCreate": hive,
    ''' key, value name) and the settings under HKLM\Software\Selravio.
    ''' </summary>
    Public Module SelravioFunctions

        ''' <summary>
        ''' The data folder (registry value HKLM\Software\Selravio\Path), ending in a separator;
        ''' without it the common application data folder's Selravio folder.
        ''' </summary>
        Public ReadOnly Property SelravioPath() As String
            Get
                Dim p As String = RegistryRW_STR("HKLM\Software\Selravio\Path", False, False)
                If p = "" Then p = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Selravio")
                If Not p.EndsWith(IO.Path.DirectorySeparatorChar) And Not p.EndsWith("\") Then p = p & IO.Path.DirectorySeparatorChar
                Return p
            End Get
        End Property

        ''' <summary>
        ''' The user/password mapping INI file (or "true"/"false"): HKLM\Software\Selravio\UserPassMapping.
        ''' </summary>
        Public ReadOnly Property UserPassMapping() As String
            Get
                Return RegistryRW_STR("HKLM\Software\Selravio\UserPassMapping", False, False)
            End Get
        End Property

        Public ReadOnly Property ThisSessionUser() As String
            Get
                Return Environment.UserName
            End Get
        End Property

        Public Function Translate(ByVal text As String) As String
            Return german.TranslateIt(text)
        End Function

        Public Sub Logge(ByVal text As String, Optional ByVal NewFile As Boolean = False, Optional ByVal FileName As String = "")
            On Error Resume Next
            If FileName <> "" Then Selravio.Library.Logge.LogFileName = FileName
            If NewFile Then IO.File.Delete(SelravioPath & Selravio.Library.Logge.LogFileName)
            Selravio.Library.Logge.logge(text)
        End Sub

        ''' <summary>
        ''' Creates the COM server by its ProgId; with RaiseErrors False a failure gives Nothing.
        ''' </summary>
        Public Function CreateCOMObject(ByVal ProgId As String, Optional ByVal RaiseErrors As Boolean = True, Optional ByVal ServerName As String = "", Optional ByVal ClassName As String = "") As Object
            If RaiseErrors Then Return CreateObject(ProgId, ServerName)
            Try
                Return CreateObject(ProgId, ServerName)
            Catch
                Return Nothing
            End Try
        End Function

        Public Function IsNumberChar(ByVal c As Char) As Boolean
            Return Char.IsDigit(c) Or c = ControlChars.Back
        End Function

        ''' <summary>
        ''' The highest licence count the card provider reports; 0 when it can't be asked.
        ''' </summary>
        Public ReadOnly Property LicensedHighestCount() As Long
            Get
                Try
                    Return CreateObject("SelravioCredentials.Provider").LicensedHighestCount
                Catch
                    Return 0
                End Try
            End Get
        End Property

        Public Function HasGemaltoDrive() As Boolean
            On Error Resume Next
            For Each d As IO.DriveInfo In IO.DriveInfo.GetDrives()
                If d.IsReady AndAlso InStr(LCase(d.VolumeLabel), "gemalto") > 0 Then Return True
            Next
            Return False
        End Function

        Public Function Date_SecondsSTR(ByVal d As Date) As String
            Return Format(d, "yyyy-MM-dd HH:mm:ss")
        End Function

        Private Function OpenKey(ByVal Path As String, ByVal Create As Boolean, ByVal Writable As Boolean, ByVal Use64Bit As Boolean, ByRef ValueName As String) As RegistryKey
            Dim parts() As String = Split(Path, "\")
            Dim hive As RegistryHive = RegistryHive.LocalMachine
            Select Case UCase(parts(0))
                Case "HKCU", "HKEY_CURRENT_USER" : hive = RegistryHive.CurrentUser
                Case "HKCR", "HKEY_CLASSES_ROOT" : hive = RegistryHive.ClassesRoot
                Case "HKU", "HKEY_USERS" : hive = RegistryHive.Users
            End Select
            ValueName = parts(UBound(parts))
            Dim subKey As String = Join(parts.Skip(1).Take(parts.Length - 2).ToArray(), "\")
            Dim baseKey As RegistryKey = RegistryKey.OpenBaseKey(hive, If(Use64Bit, RegistryView.Registry64, RegistryView.Default))
            If Create Then Return baseKey.CreateSubKey(subKey)
            Return baseKey.OpenSubKey(subKey, Writable)
        End Function

        ''' <summary>
        ''' A string value by its path; "" where it isn't there. Writing creates the key when
        ''' CreateKey is set.
        ''' </summary>
        Public Property RegistryRW_STR(ByVal Path As String, Optional ByVal CreateKey As Boolean = True, Optional ByVal Use64Bit As Boolean = False) As String
            Get
                Try
                    Dim name As String = ""
                    Dim key As RegistryKey = OpenKey(Path, False, False, Use64Bit, name)
                    If key Is Nothing Then Return ""
                    Using key
                        Return CStr(key.GetValue(name, ""))
                    End Using
                Catch
                    Return ""
                End Try
            End Get
            Set(ByVal Value As String)
                Dim name As String = ""
                Dim key As RegistryKey = OpenKey(Path, CreateKey, True, Use64Bit, name)
                If key Is Nothing Then Exit Property
                Using key
                    key.SetValue(name, Value)
                End Using
            End Set
        End Property

    End Module

    Public Module RegistryWriter
        Public Sub set_RegistryRW_STR(ByVal Path As String, ByVal CreateKey As Boolean, ByVal Use64Bit As Boolean, ByVal Value As String)
            RegistryRW_STR(Path, CreateKey, Use64Bit) = Value
        End Sub
    End Module

End Namespace
