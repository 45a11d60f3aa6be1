Option Strict Off
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Diagnostics
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' Hosts the whole credential flow. Load picks a late-bound provider into CP, settles LicenseCount,
''' fills the account boxes and reads the card into Certificates and certlist. The two password
''' boxes then gate the list and the OK button, and OK_Click stores pass1 against each checked
''' certificate through CP.UserPassword.
''' </summary>
Public Class SetCredentials

    ''' <summary>
    ''' Element 0 is the executable path, so the first user argument is CommandLine(1), which Load
    ''' reads for the "e" switch.
    ''' </summary>
    Dim CommandLine As String() = Environment.GetCommandLineArgs()
    ''' <summary>
    ''' Field initialisers run when the form is constructed, before Load, so UserName holds the
    ''' NTAccount form of the current identity, e.g. "CORP\alice".
    ''' </summary>
    Private User As Object = System.Security.Principal.WindowsIdentity.GetCurrent()
    Private UserName As Object = User.Name
    Private ComputerName As Object = SystemInformation.ComputerName
    ''' <summary>
    ''' Holds the late-bound provider object. It stays Nothing until Load assigns it, so every other
    ''' method here that calls through CP relies on Load having run first.
    ''' </summary>
    Private CP As Object = Nothing

    ''' <summary>
    ''' Filled from UserOfDefaultCertificate once CP exists, and used only when UserName is blank.
    ''' </summary>
    Private DefaultUser As String = ""
    ''' <summary>
    ''' One entry per card certificate, filled by EnumCardCertificates. OK_Click uses the checked
    ''' list index directly as the index into Certificates.
    ''' </summary>
    Private Structure certs
        Dim SimpleInfo As String
        Dim FullInfo As String
        Dim issuer As String
        Dim ValidFromDate As String
        Dim ValidToDate As String
        Dim hash As String
        Dim Serial As String
        Dim csp As String
        Dim publickey As String
        ''' <summary>
        ''' Hex text of the exported certificate, two hex digits per byte, decoded back into bytes
        ''' for the X509Certificate2 import.
        ''' </summary>
        Dim Certificate As String
        ''' <summary>
        ''' Together with csp and the space-free hash, this forms the KeyInfo key under which
        ''' OK_Click stores the password.
        ''' </summary>
        Dim UniqueContainerName As String
        Dim FullCertObj As Object
        Dim FullCertObjnet As X509Certificate2
    End Structure
    ''' <summary>
    ''' Stays below 1 until some source reports a licence. Any positive value hides the Homepage and
    ''' Import License menu entries.
    ''' </summary>
    Dim LicenseCount As Long = 0
    Private Certificates As certs()
    ''' <summary>
    ''' Taken from CP.CertificateCount. The array is sized CertCount - 1, so slot i matches provider
    ''' index i.
    ''' </summary>
    Private CertCount As Long = 0
    ''' <summary>
    ''' Read from UserPassMapping. It is treated as an INI file path only when it contains ".ini"
    ''' and is neither "true" nor "false".
    ''' </summary>
    Private UPI As String = ""


    ''' <summary>
    ''' Disposed, FormClosed and FormClosing all drop the CP reference. Whichever of them fires
    ''' first clears it, and the later ones only reassign Nothing.
    ''' </summary>
    Private Sub SetCredentials_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        On Error Resume Next
        CP = Nothing
        Err.Clear()
    End Sub

    Private Sub SetCredentials_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error Resume Next
        CP = Nothing
        Err.Clear()
    End Sub

    Private Sub SetCredentials_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next
        CP = Nothing
        Err.Clear()
    End Sub

    Private Sub SetCredentials_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error Resume Next

        ' Starts fully locked. Typing in pass1 unlocks pass2, matching passwords unlock the list,
        ' and a checked item unlocks OK.
        pass2.Enabled = False
        OK.Enabled = False
        certlist.Enabled = False
        certlist.Items.Clear()
        certlist.SelectedItems.Clear()
        UPI = UserPassMapping

        Me.Text = Translate(Me.Text)

        If LicensedHighestCount < 1 Then LicenseCount = LicensedHighestCount
        If LicenseCount < 1 Then
            If HasGemaltoDrive() = True Then LicenseCount = 1
        End If


        ' Tries the DLL-based ProgID first and falls back to the other ProgID when creation fails
        ' or returns Nothing.
        CP = Nothing : Err.Clear()
        CP = CreateObject("SelravioCredentialsDLL.Provider")
        If Err.Number <> 0 Or CP Is Nothing Then
            CP = Nothing : Err.Clear()
            CP = CreateObject("SelravioCredentials.Provider")
        Else
            ' Under On Error Resume Next, a failing read of CP.info resumes inside the Then
            ' branch. The inner Err.Number test therefore catches that case, and a non-positive
            ' info value is handled by the Else branch.
            If CP.info > 0 Then
                If Err.Number <> 0 Then
                    CP = Nothing : Err.Clear()
                    CP = CreateObject("SelravioCredentials.Provider")
                End If
            Else
                CP = Nothing : Err.Clear()
                CP = CreateObject("SelravioCredentials.Provider")
            End If
        End If

        ' Read only after CP is assigned, because the property calls through CP.
        DefaultUser = UserOfDefaultCertificate

        Err.Clear()
        ' Example: "CORP\alice" gives domain "CORP" and user "alice", and both boxes are locked. A
        ' name with no backslash leaves domain empty.
        If Trim(UserName) = "" Then UserName = DefaultUser
        If Trim(UserName) <> "" Then
            If InStr(UserName, "\") > 0 Then
                domain.Text = Split(UserName, "\")(0)
                usern.Text = Split(UserName, "\")(1)
            Else
                domain.Text = ""
                usern.Text = UserName
            End If
            domain.Enabled = False
            usern.Enabled = False
        End If

        ' A local account reports the computer name as its domain. On PC01, "PC01\bob" leaves
        ' domain blank, so OK_Click stores the password under plain "bob".
        If LCase(domain.Text) = LCase(ComputerName) Then domain.Text = ""

        Err.Clear()
        ' When the current provider reports no licence, the same ProgID sequence is created again
        ' and the count re-read, then CreateCOMObject is tried, then the drive check. Every
        ' re-read is guarded by LicenseCount < 1, so the first positive count is kept. Whatever CP
        ' is assigned last is the object all later calls use.
        LicenseCount = CP.LicensedHighestCount
        If LicenseCount < 1 Then
            If Err.Number <> 0 Then Err.Clear()
            If LicenseCount < 1 Then
                Err.Clear()
                CP = CreateObject("SelravioCredentialsDLL.Provider")
                If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                If Err.Number <> 0 Or LicenseCount < 1 Then
                    CP = Nothing : Err.Clear()
                    CP = CreateObject("SelravioCredentials.Provider")
                    If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                Else
                    If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                    If CP.info > 0 Then
                        If Err.Number <> 0 Then
                            CP = Nothing : Err.Clear()
                            CP = CreateObject("SelravioCredentials.Provider")
                            If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                        End If
                    Else
                        CP = Nothing : Err.Clear()
                        CP = CreateObject("SelravioCredentials.Provider")
                        If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                    End If
                End If
            End If
            If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
            If LicenseCount < 1 Then
                CP = Nothing : Err.Clear()
                ' If this raises an error or yields Nothing, the non-DLL ProgID is created instead
                ' and asked for its count.
                CP = CreateCOMObject("SelravioCredentialsDLL.Provider", True, "", "provider")
                If Err.Number <> 0 Then
                    CP = CreateObject("SelravioCredentials.Provider")
                    Err.Clear()
                    If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                    If Err.Number <> 0 Then
                        CP = CreateObject("SelravioCredentials.Provider")
                        If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                    End If
                ElseIf CP Is Nothing Then
                    CP = CreateObject("SelravioCredentials.Provider")
                    If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                End If
            End If
        End If
        If LicenseCount < 1 Then
            If HasGemaltoDrive() = True Then LicenseCount = 1
        End If
        ' Once any licence is known, both Tools entries are hidden, so a licensed setup can't
        ' re-import from this form.
        If LicenseCount > 0 Then
            BlogToolStripMenuItem.Visible = False
            ImportLicenseToolStripMenuItem.Visible = False
        End If
        ' Lets the form repaint before the card enumeration.
        Application.DoEvents()

        EnumCardCertificates()

        Err.Clear()
        ' When no argument exists, CommandLine(1) raises an error, and Resume Next continues
        ' inside this If. The Err.Number test below keeps that case from reaching the switch
        ' check.
        If CommandLine(1) <> "" Then
            If Err.Number = 0 Then
                ' Accepts "e", "/e" or "-e", trimmed and case-insensitive. It unlocks both boxes
                ' and empties the user name so another account can be typed in.
                If LCase(Trim(CommandLine(1))) = "e" Or LCase(Trim(CommandLine(1))) = "/e" Or LCase(Trim(CommandLine(1))) = "-e" Then
                    domain.Enabled = True
                    usern.Enabled = True
                    usern.Text = ""
                End If
            End If
        End If
        Application.DoEvents()

        Err.Clear()
    End Sub

    Private Sub EnumCardCertificates()
        On Error Resume Next

        Dim i As Long = 0
        Dim i2 As Long = 0
        Dim CertObj As Object = Nothing : Dim cert As X509Certificate2 = Nothing
        Dim CertBuf() As Byte = Nothing
        ' Both settings are written to the provider before CertificateCount and cert(i) are read
        ' below.
        CP.EnumAllCertificates = "false"
        CP.ListONLYHardwaretoken = True

        CertCount = CP.CertificateCount
        If CertCount > 0 Then
            ' Nothing is rebuilt when the count is zero or the read fails, so Certificates and
            ' certlist keep whatever they held before.
            ReDim Certificates(CertCount - 1)

            certlist.Items.Clear()
            certlist.SelectedItems.Clear()

            For i = 0 To CertCount - 1
                CertObj = Nothing
                CertObj = CP.cert(i)
                cert = New X509Certificate2
                Certificates(i).issuer = CertObj.GetInfo(1)
                Certificates(i).SimpleInfo = CertObj.GetInfo(0)
                Certificates(i).FullCertObj = CertObj
                ' The exported bytes come back from CP.Base2HEX as hex text and are decoded below
                ' into a byte array for the .NET import.
                Certificates(i).Certificate = CP.Base2HEX(CertObj.Export(0))
                If Certificates(i).Certificate IsNot Nothing Then
                    Err.Clear()
                    If Trim(Certificates(i).Certificate) <> "" Then
                        If Err.Number = 0 Then
                            ' Example: "3082" has length 4, giving a 2-byte buffer. i2 = 0 takes
                            ' "30" (48) and i2 = 1 takes "82" (130). An odd final digit is dropped
                            ' by the integer division.
                            ReDim CertBuf(Len(Certificates(i).Certificate) \ 2 - 1)
                            For i2 = 0 To (Len(Certificates(i).Certificate) \ 2 - 1)
                                CertBuf(i2) = CByte(Val("&H" & Mid(Certificates(i).Certificate, i2 * 2 + 1, 2)))
                            Next i2
                            cert.Import(CertBuf)
                            Certificates(i).FullCertObjnet = cert
                        End If
                    End If
                End If
                Certificates(i).FullInfo = CertObj.SubjectName
                Certificates(i).hash = CertObj.Thumbprint
                ' Prefers the key bytes of the imported .NET certificate, in hex. When that is
                ' empty, it falls back to the provider object's encoded key.
                Certificates(i).publickey = CP.ba2hex(cert.PublicKey.EncodedKeyValue.RawData)
                If Trim(Certificates(i).publickey) = "" Then
                    Certificates(i).publickey = CP.Base2HEX(CertObj.publickey.EncodedKey.Value)
                End If
                Certificates(i).Serial = CertObj.serialnumber
                Certificates(i).ValidFromDate = CertObj.ValidFromDate
                Certificates(i).ValidToDate = CertObj.ValidToDate
                ' Takes the provider name from the private key. If that is empty and a thumbprint
                ' exists, it asks CP by thumbprint.
                Certificates(i).csp = CertObj.PrivateKey.ProviderName

                If Certificates(i).csp = "" And Not Certificates(i).hash = "" Then
                    Certificates(i).csp = CP.ProviderName(Certificates(i).hash)
                End If
                Certificates(i).UniqueContainerName = CertObj.UniqueContainerName
                ' The container name is tried in this order: the object's own name; for one
                ' specific provider name, a fixed prefix plus the thumbprint with spaces removed
                ' ("AB 12 CD" becomes "AB12CD"); and finally CP looked up by thumbprint.
                If Trim(Certificates(i).UniqueContainerName) = "" Or Certificates(i).UniqueContainerName = Nothing Then
                    If LCase(Trim(Certificates(i).csp)) = "selravio cryptographic provider" And Not Certificates(i).hash = "" Then
                        Certificates(i).UniqueContainerName = "selravio_" & Trim(Replace(Certificates(i).hash, " ", ""))
                    End If
                End If
                If Certificates(i).UniqueContainerName = "" And Not Certificates(i).hash = "" Then
                    Certificates(i).UniqueContainerName = CP.UniqueContainerName(Certificates(i).hash)
                End If

            Next i
            ' Only the last entry is trimmed, and only when its container name is empty and at
            ' least two entries exist. Empty entries earlier in the array stay.
            If Certificates.Length > 1 Then
                If Certificates(Certificates.Length - 1).UniqueContainerName = "" Then
                    ReDim Preserve Certificates(Certificates.Length - 2)
                End If
            End If

            ' Rebuilt from the array only after every entry is filled.
            FillCertList()
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Builds one line per certificate, such as "0) Alice,&lt;valid-to&gt;,01AB,9F3C". Fields that
    ''' are empty are left out.
    ''' </summary>
    Private Sub FillCertList()
        On Error Resume Next

        Dim item As String = ""
        Dim c As Long = 0
        certlist.Items.Clear()
        certlist.SelectedItems.Clear()
        Err.Clear()
        If Certificates.Length > 0 Then
            ' Lists nothing at all when the first entry has no serial.
            If Not Certificates(0).Serial = "" Then
                If Err.Number = 0 Then
                    For Each Cert As certs In Certificates
                        Err.Clear()
                        ' Entries without SimpleInfo are skipped, and c advances for every entry,
                        ' so a line's number is its index in Certificates.
                        If Cert.SimpleInfo <> "" Then
                            If Err.Number = 0 Then
                                item = c & ") "
                                If Not Cert.SimpleInfo = "" Then item = item & Cert.SimpleInfo & ","
                                If Not Cert.ValidToDate = "" Then item = item & Cert.ValidToDate & ","
                                If Not Cert.Serial = "" Then item = item & Cert.Serial & ","

                                If Not Cert.hash = "" Then item = item & Cert.hash & ","
                                item = Trim(item)
                                ' Exactly one trailing comma is removed.
                                If Microsoft.VisualBasic.Right(item, 1) = "," Then item = Microsoft.VisualBasic.Left(item, Len(item) - 1)
                                certlist.Items.Add(item)
                            End If
                        End If
                        c += 1
                    Next Cert
                End If
            End If
        End If
        Err.Clear()

    End Sub

    ''' <summary>
    ''' The first keystroke in pass1 unlocks pass2. Both boxes empty locks everything again.
    ''' Matching, non-empty text enables the list. A mismatch disables the list and OK. A match with
    ''' at least one checked item enables OK. Example: "abc" against "" is a mismatch, so the list
    ''' stays disabled.
    ''' </summary>
    Private Sub pass1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pass1.TextChanged
        On Error Resume Next
        If pass2.Enabled = False Then pass2.Enabled = True
        If pass1.Text = "" And pass2.Text = "" Then
            OK.Enabled = False
            pass2.Enabled = False
        Else
            If pass1.Text = pass2.Text Then certlist.Enabled = True
        End If
        If Not pass1.Text = pass2.Text Then
            OK.Enabled = False
            certlist.Enabled = False
        End If

        If certlist.CheckedIndices.Count > 0 Then
            If pass1.Text = pass2.Text And Not pass1.Text = "" Then
                OK.Enabled = True
                certlist.Enabled = True
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Follows the same rules as pass1, except that it never enables pass2 itself. Once both boxes
    ''' are cleared, pass2 stays disabled until pass1 changes again.
    ''' </summary>
    Private Sub pass2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pass2.TextChanged
        On Error Resume Next

        If pass1.Text = "" And pass2.Text = "" Then
            OK.Enabled = False
            pass2.Enabled = False
        Else
            If pass1.Text = pass2.Text Then certlist.Enabled = True
        End If
        If Not pass1.Text = pass2.Text Then
            OK.Enabled = False
            certlist.Enabled = False
        End If

        If certlist.CheckedIndices.Count > 0 Then
            If pass1.Text = pass2.Text And Not pass1.Text = "" Then
                OK.Enabled = True
                certlist.Enabled = True
            End If
        End If

        Err.Clear()
    End Sub


    ''' <summary>
    ''' Returns whatever CP gives for two empty arguments. It depends on CP already being assigned.
    ''' </summary>
    Public ReadOnly Property UserOfDefaultCertificate() As String
        Get
            On Error Resume Next
            Return CP.UserOfDefaultCertificate("", "")
        End Get
    End Property



    ''' <summary>
    ''' ItemCheck fires before the check state changes, and this enables OK for any change, checking
    ''' or unchecking. Checks can only change while the list is enabled, and the text handlers allow
    ''' that only while the passwords match.
    ''' </summary>
    Private Sub certlist_ItemCheck(sender As Object, e As System.Windows.Forms.ItemCheckEventArgs) Handles certlist.ItemCheck
        On Error Resume Next
        OK.Enabled = True
        Err.Clear()
    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK.Click
        On Error Resume Next

        ' Holds the checked indices. Under Option Strict Off each one is turned into the string v
        ' and back into an Integer with CInt; the number that starts that line indexes Certificates.
        Dim si As CheckedListBox.CheckedIndexCollection = certlist.CheckedIndices
        Dim v As String = ""
        Dim idx As Integer = 0
        Dim Cert As certs : Cert = Nothing
        Dim hash As String = "" : Dim csp As String = "" : Dim UniqueContainerName As String = ""
        Dim KeyInfo As String = ""
        Dim UserPPKData As INIDatei = Nothing
        OK.Enabled = False
        ' Both calls run once, before any password is stored.
        set_RegistryRW_STR("HKLM\Software\Selravio\PKCS11Lib", True, False, "")
        set_RegistryRW_STR("HKCU\Software\Selravio\PKCS11Lib", True, False, "")
        ' OK stays disabled and the wait cursor stays on until the loop over all checked items
        ' finishes.
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        For Each v In si
            If Not v = "" Then
                hash = "" : csp = "" : UniqueContainerName = "" : KeyInfo = ""
                idx = CInt(Split(certlist.Items(CInt(v)), ")")(0)) : Cert = Nothing
                Cert = Certificates(idx)
                Err.Clear()
                If Not Cert.hash = "" Then
                    hash = Cert.hash : csp = Cert.csp : UniqueContainerName = Cert.UniqueContainerName
                    ' Fills in a missing provider name or container name by thumbprint, as the
                    ' enumeration does. A certificate that still lacks either one is skipped.
                    If csp = "" And Not hash = "" Then
                        csp = CP.ProviderName(hash)
                    End If
                    If UniqueContainerName = "" And Not hash = "" Then
                        UniqueContainerName = CP.UniqueContainerName(hash)
                    End If
                    If Not UniqueContainerName = "" And Not csp = "" And Not hash = "" Then
                        Application.DoEvents()
                        Err.Clear()
                        ' Example: container "c1", provider "P" and hash "AB 12" give
                        ' "c1@|@P@|@AB12". "@|@" plus the public key hex is appended when it is
                        ' known.
                        KeyInfo = UniqueContainerName & "@|@" & csp & "@|@" & Replace(hash, " ", "")
                        If Not KeyInfo = "" And Not Cert.publickey = "" Then KeyInfo = KeyInfo & "@|@" & Cert.publickey
                        Err.Clear()
                        ' If reading info raises an error, Resume Next enters this branch with Err
                        ' set. The Err.Number test then stops the password from being stored.
                        If CP.info > 0 Then
                            If Err.Number = 0 Then

                                ' An empty user name stores nothing. An empty domain stores under
                                ' the plain name; otherwise the key is "DOMAIN\name".
                                If Not usern.Text = "" Then
                                    If domain.Text = "" Then
                                        CP.UserPassword(usern.Text, KeyInfo) = pass1.Text
                                    Else
                                        CP.UserPassword(domain.Text & "\" & usern.Text, KeyInfo) = pass1.Text
                                    End If

                                    ' Called after each stored password, once per checked
                                    ' certificate.
                                    CP.disableMonitoring()
                                    Err.Clear()

                                    ' UPI is re-read if it is empty. "true", "false" or a value
                                    ' without ".ini" skips the INI cleanup, and the file must also
                                    ' exist.
                                    If UPI = "" Then UPI = UserPassMapping
                                    If Not UPI = "" And Not LCase(UPI) = "true" And Not LCase(UPI) = "false" And InStr(LCase(UPI), ".ini") > 0 Then
                                        Err.Clear()
                                        If System.IO.File.Exists(UPI) Then
                                            If Err.Number = 0 Then

                                                UserPPKData = New INIDatei(UPI, False, False, Nothing)
                                                If Not UserPPKData.WertLesen(usern.Text, "PKCS11_last", "", 10240, Nothing, "") = "" Then
                                                    UserPPKData.WertSchreiben(usern.Text, "PKCS11_last", "", "")
                                                    UserPPKData.SchlüsselLöschen(usern.Text, "PKCS11_last")
                                                    UserPPKData.SchlüsselLöschen("Generic", "uSNChanged")
                                                    UserPPKData.SchlüsselLöschen("Generic", "LastSync")
                                                End If
                                                If Not UserPPKData.WertLesen(domain.Text & "\" & usern.Text, "PKCS11_last", "", 10240, Nothing, "") = "" Then
                                                    UserPPKData.WertSchreiben(domain.Text & "\" & usern.Text, "PKCS11_last", "", "")
                                                    UserPPKData.SchlüsselLöschen(domain.Text & "\" & usern.Text, "PKCS11_last")
                                                    UserPPKData.SchlüsselLöschen("Generic", "uSNChanged")
                                                    UserPPKData.SchlüsselLöschen("Generic", "LastSync")
                                                End If
                                                If Not UserPPKData.WertLesen("PKCS11_last", usern.Text, "", 10240, Nothing, "") = "" Then
                                                    UserPPKData.WertSchreiben("PKCS11_last", usern.Text, "", "")
                                                    UserPPKData.SchlüsselLöschen("PKCS11_last", usern.Text)
                                                    UserPPKData.SchlüsselLöschen("Generic", "uSNChanged")
                                                    UserPPKData.SchlüsselLöschen("Generic", "LastSync")
                                                End If
                                                If Not UserPPKData.WertLesen("PKCS11_last", domain.Text & "\" & usern.Text, "", 10240, Nothing, "") = "" Then
                                                    UserPPKData.WertSchreiben("PKCS11_last", domain.Text & "\" & usern.Text, "", "")
                                                    UserPPKData.SchlüsselLöschen("PKCS11_last", domain.Text & "\" & usern.Text)
                                                    UserPPKData.SchlüsselLöschen("Generic", "uSNChanged")
                                                    UserPPKData.SchlüsselLöschen("Generic", "LastSync")
                                                End If
                                                If Not UserPPKData.WertLesen(usern.Text, "PKLib", "", 10240, Nothing, "") = "" Then
                                                    UserPPKData.WertSchreiben(usern.Text, "PKLib", "", "")
                                                    UserPPKData.SchlüsselLöschen(usern.Text, "PKLib")
                                                    UserPPKData.SchlüsselLöschen("Generic", "uSNChanged")
                                                    UserPPKData.SchlüsselLöschen("Generic", "LastSync")
                                                End If
                                                If Not UserPPKData.WertLesen(domain.Text & "\" & usern.Text, "PKLib", "", 10240, Nothing, "") = "" Then
                                                    UserPPKData.WertSchreiben(domain.Text & "\" & usern.Text, "PKLib", "", "")
                                                    UserPPKData.SchlüsselLöschen(domain.Text & "\" & usern.Text, "PKLib")
                                                    UserPPKData.SchlüsselLöschen("Generic", "uSNChanged")
                                                    UserPPKData.SchlüsselLöschen("Generic", "LastSync")
                                                End If
                                                UserPPKData = Nothing

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        Next v
        Err.Clear()
        ' Restored after the loop whatever the outcome, so OK can be pressed again.
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
        OK.Enabled = True

        Err.Clear()
    End Sub

    Private Sub ImportLicenseToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles ImportLicenseToolStripMenuItem.Click
        On Error Resume Next

        Dim lct As Long = 0
        ' InputBox returns an empty string on Cancel, and that string is still passed to
        ' CP.ImportLicense.
        CP.ImportLicense(InputBox(Translate("Enter License"), Translate("Selravio")))
        ' Repeats the provider and count sequence from Load, so a count that became positive after
        ' the import is picked up and kept by the LicenseCount < 1 guards.
        If LicenseCount < 1 Then LicenseCount = LicensedHighestCount
        If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
        If LicenseCount < 1 Then
            Err.Clear()
            CP = CreateObject("SelravioCredentialsDLL.Provider")
            If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
            If Err.Number <> 0 Or LicenseCount < 1 Then
                CP = Nothing : Err.Clear()
                CP = CreateObject("SelravioCredentials.Provider")
                If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
            Else
                If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                If CP.info > 0 Then
                    If Err.Number <> 0 Then
                        CP = Nothing : Err.Clear()
                        CP = CreateObject("SelravioCredentials.Provider")
                        If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                    End If
                Else
                    CP = Nothing : Err.Clear()
                    CP = CreateObject("SelravioCredentials.Provider")
                    If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                End If
            End If
        End If
        If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
        If LicenseCount < 1 Then
            CP = Nothing : Err.Clear()
            CP = CreateCOMObject("SelravioCredentialsDLL.Provider", True, "", "provider")
            If Err.Number <> 0 Then
                CP = CreateObject("SelravioCredentials.Provider")
                Err.Clear()
                If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                If Err.Number <> 0 Then
                    CP = CreateObject("SelravioCredentials.Provider")
                    If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
                End If
            ElseIf CP Is Nothing Then
                CP = CreateObject("SelravioCredentials.Provider")
                If LicenseCount < 1 Then LicenseCount = CP.LicensedHighestCount
            End If
        End If

        If LicenseCount < 1 Then
            If HasGemaltoDrive() = True Then LicenseCount = 1
        End If

        ' Shows the final count, which includes the single licence from the drive check.
        MsgBox(Translate("Total Licenses: ") & LicenseCount, MsgBoxStyle.OkOnly, Translate("Selravio"))
        If LicenseCount > 0 Then
            BlogToolStripMenuItem.Visible = False
            ImportLicenseToolStripMenuItem.Visible = False
        End If
        Err.Clear()
    End Sub

    Private Sub BlogToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles BlogToolStripMenuItem.Click
        On Error Resume Next

        ' The address passes through Translate first, and Process.Start hands it to the shell's
        ' default handler.
        Process.Start(Translate("http://www.product-site.example"))
        Err.Clear()
    End Sub

    Private Sub ToolsToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles ToolsToolStripMenuItem.Click
        On Error Resume Next

        Err.Clear()
    End Sub

    Private Sub MenuStrip1_ItemClicked(sender As Object, e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked

    End Sub
End Class
