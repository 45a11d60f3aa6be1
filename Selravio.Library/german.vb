''' <summary>
''' Translates the windows' strings into the language set for the user
''' (HKCU\Software\Selravio\PDF\language: "de", "german" or "deutsch" for German). A string
''' without an entry comes back as it was.
''' </summary>
Public Class german

    ''' <summary>
    ''' Keys are matched exactly and case-sensitively (the default comparer), so a caption must be
    ''' passed as it stands, trailing colon or space included; the last two entries are the reasons
    ''' that Provider.ChangePasswordCard returns.
    ''' </summary>
    Private Shared ReadOnly German As New Dictionary(Of String, String) From {
        {"Fabrikam KeyCard PIN Changer", "Fabrikam KeyCard PIN-Änderung"},
        {"Selravio Smart Login Set Credentials", "Selravio Smart Login Anmeldedaten setzen"},
        {"Enter License", "Lizenz eingeben"},
        {"Total Licenses: ", "Lizenzen gesamt: "},
        {"ChangePass", "Kennwort ändern"},
        {"Domain:", "Domäne:"},
        {"Username:", "Benutzername:"},
        {"Old Password:", "Altes Kennwort:"},
        {"New Password:", "Neues Kennwort:"},
        {"Repeat Password:", "Kennwort wiederholen:"},
        {"AllowSamePass", "Gleiches Kennwort erlauben"},
        {"ForceUserName", "Benutzernamen erzwingen"},
        {"Change", "Ändern"},
        {"Old Password invalid", "Altes Kennwort ungültig"},
        {"Password and repeat Password do not match", "Kennwort und Wiederholung stimmen nicht überein"},
        {"New and old Password are identical", "Neues und altes Kennwort sind identisch"},
        {"Password could not be changed", "Das Kennwort konnte nicht geändert werden"}
    }

    Public Shared Function TranslateIt(ByVal text As String) As String
        ' The setting is read again on every call, from the 32-bit view as RegRead's default, then
        ' trimmed and lowercased, so " De " counts as German.
        Dim language As String = LCase(Trim(Helpers.RegistryRW_STR("HKCU\Software\Selravio\PDF\language", False, False)))
        ' StartsWith("de") also takes "deutsch" and any other value that begins with "de".
        If language.StartsWith("de") Or language = "german" Then
            If German.ContainsKey(text) Then Return German(text)
        End If
        Return text
    End Function

End Class
