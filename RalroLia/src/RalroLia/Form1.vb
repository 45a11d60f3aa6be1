Option Strict Off
Option Explicit On

Imports ADSIEdit
Imports System.IO

Namespace RalroLia
''' <summary>
''' Form with four tabs: saving and loading a value by ID, entering credentials, uploading and
''' downloading INI files, and building the directory objects. Every handler runs under On Error
''' Resume Next, so a failing statement falls through to the next one and the closing Err.Clear()
''' discards the error. Controls that a handler disables at its start are re-enabled at its end
''' whether or not the work succeeded.
''' </summary>
Public Class Form1

#Region "Variables"
    ''' <summary>
    ''' Re-entrancy guard for PassChanged: while it is True, a nested call does nothing.
    ''' </summary>
    Private LockPassChanged As Boolean = False
    ''' <summary>
    ''' True while loaddata_Click writes the loaded value into TextValue. Text_Changed then skips
    ''' its button logic, so the TextChanged event raised by the load cannot override the button
    ''' states that loaddata_Click sets.
    ''' </summary>
    Private Loading As Boolean = False

#End Region

    ''' <summary>
    ''' Enables Button1 only when the trimmed username is non-blank and both trimmed passwords are
    ''' non-blank and equal. For example, "abc " and "abc" match because both trim to "abc". The
    ''' three credential TextChanged handlers and Form1_Load call it.
    ''' </summary>
    Private Sub PassChanged()
        On Error Resume Next
        If LockPassChanged = False Then
            LockPassChanged = True
            If Trim$(user.Text) <> "" Then
                If (Trim$(pass1.Text) <> "") And Trim$(pass2.Text) <> "" Then
                    If Trim$(pass1.Text) = Trim$(pass2.Text) Then
                        Button1.Enabled = True
                    Else
                        Button1.Enabled = False
                    End If
                Else
                    Button1.Enabled = False
                End If
            Else
                Button1.Enabled = False
            End If
            ' The guard is released here so the next text change is evaluated again.
            LockPassChanged = False
        End If
        Err.Clear()

    End Sub


    Private Sub pass1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pass1.TextChanged
        On Error Resume Next
        PassChanged()
        Err.Clear()

    End Sub

    Private Sub pass2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pass2.TextChanged
        On Error Resume Next
        PassChanged()
        Err.Clear()

    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        ' Clears the progress log that Button5_Click fills.
        dtext.Text = ""
        ' The Schema tab is hidden unless this registry value trims to exactly "1".
        If Trim$(RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) <> "1" Then
            Dim myTabManager As New clsTabManager
            myTabManager.SetInvisible(Schema)
            myTabManager = Nothing
        End If
        ' Sets the starting enabled state of Button1, savedata and loaddata from whatever text the
        ' boxes hold at load.
        PassChanged()
        Text_Changed()
        Err.Clear()
    End Sub

    Private Sub user_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles user.TextChanged
        On Error Resume Next
        PassChanged()
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Saves only under the same conditions that enable Button1. The username and password are
    ''' trimmed before they are stored.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        Me.Cursor = Cursors.WaitCursor
        Cursor.Current = Cursors.WaitCursor
        If Trim$(user.Text) <> "" Then
            If Trim$(pass1.Text) <> "" Then
                If Trim$(pass1.Text) = Trim$(pass2.Text) Then
                    Button1.Enabled = False
                    Call EasyADSIEditor.SaveUserNameAndPassword(Trim$(user.Text), Trim$(pass1.Text))
                    ' Clearing the password boxes raises TextChanged, so PassChanged runs and
                    ' keeps Button1 disabled because both passwords are now blank.
                    pass1.Text = ""
                    pass2.Text = ""
                    Button1.Enabled = False
                End If
            End If
        End If
        Me.Cursor = Cursors.Default
        Cursor.Current = Cursors.Default
        Err.Clear()


    End Sub

    ''' <summary>
    ''' Stores TextValue under the trimmed ID through the SoftTokenSTR property setter. Both the ID
    ''' and the value must be non-blank. Afterwards Save is disabled and Load enabled so the stored
    ''' value can be read back.
    ''' </summary>
    Private Sub savedata_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles savedata.Click
        On Error Resume Next
        Me.Cursor = Cursors.WaitCursor
        Cursor.Current = Cursors.WaitCursor
        If Trim$(IDtext.Text) <> "" Then
            If Trim$(TextValue.Text) <> "" Then
                savedata.Enabled = False
                loaddata.Enabled = True
                Application.DoEvents()
                ' The ID is trimmed but the value is stored exactly as typed.
                EasyADSIEditor.SoftTokenSTR(Trim$(IDtext.Text), "", "", False) = TextValue.Text
            End If
        End If
        Me.Cursor = Cursors.Default
        Cursor.Current = Cursors.Default
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reads the value for the trimmed ID into TextValue with the inputs locked. Because Loading
    ''' suppresses Text_Changed, the states set at the end are final: Save on, Load off.
    ''' </summary>
    Private Sub loaddata_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles loaddata.Click
        On Error Resume Next
        Me.Cursor = Cursors.WaitCursor
        Cursor.Current = Cursors.WaitCursor
        If Trim$(IDtext.Text) <> "" Then
            savedata.Enabled = False
            loaddata.Enabled = False
            hashbox.Enabled = False
            Loading = True
            TextValue.Enabled = False
            IDtext.Enabled = False
            TextValue.Text = EasyADSIEditor.SoftTokenSTR(Trim$(IDtext.Text), "", "", False)
            TextValue.Enabled = True
            IDtext.Enabled = True
            hashbox.Enabled = True
            savedata.Enabled = True
            loaddata.Enabled = False
        End If
        Me.Cursor = Cursors.Default
        Cursor.Current = Cursors.Default
        ' Reset outside the If, so Loading is cleared even when the ID was blank.
        Loading = False

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Button rule: a blank ID disables both buttons. A non-blank ID with a value enables Save
    ''' only; with an empty value it enables Load only. The value is not trimmed here, so a
    ''' whitespace-only value enables Save, while savedata_Click still ignores it.
    ''' </summary>
    Private Sub Text_Changed()
        On Error Resume Next
        If Loading = False Then
            If Trim$(IDtext.Text) <> "" Then
                loaddata.Enabled = True
                If TextValue.Text <> "" Then
                    savedata.Enabled = True
                    loaddata.Enabled = False
                Else
                    savedata.Enabled = False
                    loaddata.Enabled = True
                End If
            Else
                loaddata.Enabled = False
                savedata.Enabled = False
            End If
        End If
        Err.Clear()

    End Sub

    Private Sub ID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IDtext.TextChanged
        On Error Resume Next
        Text_Changed()
        Err.Clear()

    End Sub

    Private Sub TextValue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextValue.TextChanged
        On Error Resume Next
        Text_Changed()
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Opens the file dialog with the folder and file name taken from the current inifile path. For
    ''' "C:\cfg\app.ini", the last segment is "app.ini" (7 characters), so the initial directory is
    ''' the first 14 − 7 = 7 characters, "C:\cfg\".
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        On Error Resume Next
        Dim myfilename As String
        myfilename = ""
        OpenFileDialog1.Title = "Please choose INI File"
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.FileName = ""
        If inifile.Text <> "" Then
            If InStr(inifile.Text, "\") > 0 Then
                myfilename = Split(inifile.Text, "\")(UBound(Split(inifile.Text, "\")))
                ' A path ending in "\" gives an empty last segment, so nothing is preselected.
                If myfilename <> "" Then
                    OpenFileDialog1.InitialDirectory = Strings.Left(inifile.Text, Len(inifile.Text) - Len(myfilename))
                    OpenFileDialog1.FileName = myfilename
                End If
            End If
        End If

        OpenFileDialog1.Filter = "INI Files|*.ini"
        OpenFileDialog1.ShowDialog()
        If Trim$(OpenFileDialog1.FileName) <> "" Then
            ' The path is written back only when it differs case-insensitively from the current
            ' text. Reselecting the same file therefore does not raise inifile_TextChanged and
            ' reset hashbox.
            If LCase(Trim$(OpenFileDialog1.FileName)) <> LCase(Trim$(inifile.Text)) Then
                inifile.Text = OpenFileDialog1.FileName
            End If
        End If

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Download: asks INISoftToken for the file, passing the path as the key argument. The path
    ''' must be non-blank, contain a backslash and have no CR or LF. "OK" appears only when a
    ''' non-blank token comes back and the file's Generic/uSNChanged value is neither "0" nor empty.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        On Error Resume Next
        Dim myfile As String
        Dim myiniToken As String
        Dim myinifile As INIDatei
        Dim myuSNChanged As String
        myfile = inifile.Text
        myiniToken = ""
        myinifile = Nothing
        ' Starting at "0" means that skipping the read ends in "NOT OK".
        myuSNChanged = "0"

        Me.Cursor = Cursors.WaitCursor
        Cursor.Current = Cursors.WaitCursor
        ' All INI-tab controls are locked during the transfer and unlocked at the end.
        inifile.Enabled = False
        Button4.Enabled = False
        Button3.Enabled = False
        Button2.Enabled = False
        hashbox.Enabled = False
        If Trim$(myfile) <> "" Then
            If InStr(myfile, "\") > 0 Then
                If InStr(myfile, vbLf) = 0 And InStr(myfile, vbCr) = 0 Then
                    myiniToken = EasyADSIEditor.INISoftToken(myfile, True, "", "", False)
                End If
            End If
        End If

        If Trim$(myiniToken) <> "" Then

            myinifile = New INIDatei(myfile, False, False, Nothing)
            ' The "0" default makes a missing key read as "0", which counts as failure.
            myuSNChanged = myinifile.WertLesen("Generic", "uSNChanged", "0", 1024, Nothing)
            myinifile = Nothing
            If myuSNChanged <> "0" And myuSNChanged <> "" Then
                MsgBox("OK", MsgBoxStyle.OkOnly, "OK")
            Else
                MsgBox("NOT OK", MsgBoxStyle.OkOnly, "NOT OK")
            End If
        Else
            MsgBox("NOT OK", MsgBoxStyle.OkOnly, "NOT OK")
        End If

        Me.Cursor = Cursors.Default
        Cursor.Current = Cursors.Default
        inifile.Enabled = True
        Button2.Enabled = True
        Button4.Enabled = True
        Button3.Enabled = True
        hashbox.Enabled = True

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Upload: the same path checks as download, and the file must exist. A blank "Save as" box is
    ''' filled with the uppercased result of Crypto.GenerateMD5Hash on the path, and that name
    ''' becomes the key the file is stored under.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        On Error Resume Next
        Dim myfile As String
        Dim myiniToken As String
        Dim myinifile As INIDatei
        Dim myuSNChanged As String
        Dim myhash As String
        myfile = inifile.Text
        myiniToken = ""
        myinifile = Nothing
        myuSNChanged = "0"
        myhash = ""

        Me.Cursor = Cursors.WaitCursor
        Cursor.Current = Cursors.WaitCursor
        inifile.Enabled = False
        Button4.Enabled = False
        Button3.Enabled = False
        Button2.Enabled = False
        hashbox.Enabled = False
        If Trim$(myfile) <> "" Then
            If InStr(myfile, "\") > 0 Then
                If InStr(myfile, vbLf) = 0 And InStr(myfile, vbCr) = 0 Then
                    If File.Exists(myfile) = True Then
                        ' Under Resume Next, an error raised by the existence check leaves Err
                        ' set, and the upload is skipped.
                        If Err.Number = 0 Then

                            If Trim$(hashbox.Text) = "" Then
                                hashbox.Text = Trim$(UCase(Crypto.GenerateMD5Hash(myfile, False)))
                            End If
                            myhash = hashbox.Text
                            If myhash <> "" Then
                                myinifile = New INIDatei(myfile, False, False, Nothing)
                                ' Writing uSNChanged and then deleting it leaves the local file
                                ' with no uSNChanged key and with Sync set to "1" before it is
                                ' stored. The file on disk is changed by these steps.
                                myinifile.WertSchreiben("Generic", "uSNChanged", "0")
                                myinifile.WertSchreiben("Generic", "Sync", "1")
                                myinifile.SchlüsselLöschen("Generic", "uSNChanged")
                                myinifile = Nothing
                                ' The setter takes the "Save as" name as its key and stores the
                                ' file path as the value. Download passes the path as the key
                                ' instead.
                                EasyADSIEditor.INISoftToken(myhash, True, "", "", False) = myfile
                            End If

                        End If
                    End If
                End If
            End If
        End If


        Me.Cursor = Cursors.Default
        Cursor.Current = Cursors.Default
        inifile.Enabled = True
        Button2.Enabled = True
        Button4.Enabled = True
        Button3.Enabled = True
        hashbox.Enabled = True

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Derives the default "Save as" name from the file name, cut at its first dot.
    ''' "C:\cfg\app.v2.ini" gives "app". This replaces anything already typed in hashbox.
    ''' </summary>
    Private Sub inifile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles inifile.TextChanged
        On Error Resume Next
        If inifile.Text <> "" Then
            If InStr(inifile.Text, "\") > 0 Then
                hashbox.Text = Split(inifile.Text, "\")(UBound(Split(inifile.Text, "\")))
                If InStr(hashbox.Text, ".") > 0 Then
                    hashbox.Text = Split(hashbox.Text, ".")(0)
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Builds, in order, the application partition, the SoftToken object, the schema attribute and
    ''' class, and the config object. Each step appends a line to dtext. Each step is tried up to
    ''' five times with DoEvents between tries. The later steps run only if the partition and
    ''' SoftToken steps succeeded.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        On Error Resume Next
        Dim myBool As Boolean
        Dim myi As Integer
        Dim myPart As DirectoryServices.DirectoryEntry
        Dim myConfigObj As DirectoryServices.DirectoryEntry
        Dim mySoftTokenObj As DirectoryServices.DirectoryEntry
        Dim myADObj As DirectoryServices.DirectoryEntry
        Dim [myClass] As String
        Dim myAttrib As String
        Dim mySoftToken As String
        Dim myConfig As String
        Dim myADEditor As ADSIEditor

        myBool = False
        myi = 0
        myPart = Nothing
        myConfigObj = Nothing
        mySoftTokenObj = Nothing
        myADObj = Nothing
        [myClass] = ""
        myAttrib = ""
        mySoftToken = ""
        myConfig = ""

        Me.Cursor = Cursors.WaitCursor
        Cursor.Current = Cursors.WaitCursor
        Button5.Enabled = False
        dtext.Enabled = False
        dtext.Text = ""
        ' The typed credentials are used, and saved with an empty third argument, only when the
        ' username and first password are non-blank and the two passwords match untrimmed.
        ' Otherwise the parameterless constructor is used.
        If user.Text <> "" And pass1.Text <> "" Then
            If pass1.Text = pass2.Text Then
                myADEditor = New ADSIEditor(user.Text, pass1.Text)

                myADEditor.SaveUserNameAndPassword(user.Text, pass1.Text, "")
            Else
                myADEditor = New ADSIEditor
            End If
        Else
            myADEditor = New ADSIEditor
        End If
        ' CreationMode stays on for the whole run and is turned off at the end.
        myADEditor.CreationMode = True


        For myi = 1 To 5
            ' Stops at the first True. After five failures myBool stays False, and every later
            ' step is skipped.
            myBool = myADEditor.CreateApplicationPartition("", "DC=SelravioPartition", "Selravio AD Partition", "", "")
            If myBool = True Then
                Exit For
            End If
            Application.DoEvents()
        Next
        Application.DoEvents()
        If myBool = True Then
            dtext.Text = "AD Application Partition created or exists" & vbCrLf
        Else
            dtext.Text = "Cannot create AD Application Partition" & vbCrLf
        End If
        Application.DoEvents()
        If myBool = True Then
            For myi = 1 To 5
                Err.Clear()
                ' Success is judged by reading Name from the returned object. Err is cleared
                ' first, so only an error from that read counts. If the read fails, mySoftToken
                ' keeps its earlier value.
                mySoftTokenObj = myADEditor.SoftTokenObject("", "DC=SelravioPartition", "", "", False)
                Err.Clear()
                mySoftToken = mySoftTokenObj.Name
                If Err.Number = 0 And mySoftToken <> "" Then
                    mySoftTokenObj.Close()
                    Exit For
                End If
                Application.DoEvents()
                mySoftTokenObj.Close()
                mySoftTokenObj = Nothing
                Err.Clear()
            Next
            If mySoftToken <> "" Then
                dtext.Text = dtext.Text & "SoftToken Object created or exists" & vbCrLf
            Else
                dtext.Text = dtext.Text & "Cannot create SoftToken Object" & vbCrLf
            End If
        End If
        Application.DoEvents()
        If myBool = True And mySoftToken <> "" Then
            ' Each pass asks for the attribute both before and after the class. A lookup is
            ' skipped once its name is known, and the loop exits when both names are known.
            For myi = 1 To 5
                Err.Clear()
                If Trim$(myAttrib) = "" Then
                    myADObj = myADEditor.AD_Attribute(ADSIEdit.ADSIEditor.SelravioSchemaAttributes.CredentialBlog, "DC=SelravioPartition", "", "", False)
                    Err.Clear()
                    myAttrib = myADObj.Name
                    If Err.Number <> 0 Then
                        myAttrib = ""
                    End If
                    myADObj.Close()
                    myADObj = Nothing
                End If
                Err.Clear()
                If Trim$([myClass]) = "" Then
                    myConfigObj = myADEditor.AD_Class(ADSIEdit.ADSIEditor.SelravioSchemaClass.CredentialSoftToken, "DC=SelravioPartition", "", "", False)
                    Err.Clear()
                    [myClass] = myConfigObj.Name
                    If Err.Number <> 0 Then
                        [myClass] = ""
                    End If
                    myConfigObj.Close()
                    myConfigObj = Nothing
                End If
                Err.Clear()
                If Trim$(myAttrib) = "" Then
                    myADObj = myADEditor.AD_Attribute(ADSIEdit.ADSIEditor.SelravioSchemaAttributes.CredentialBlog, "DC=SelravioPartition", "", "", False)
                    Err.Clear()
                    myAttrib = myADObj.Name
                    If Err.Number <> 0 Then
                        myAttrib = ""
                    End If
                    myADObj.Close()
                    myADObj = Nothing
                End If
                Application.DoEvents()


                If Trim$([myClass]) <> "" And Trim$(myAttrib) <> "" Then
                    ' InStr checks keep retries from adding the same "created or exists" line
                    ' twice.
                    If InStr(dtext.Text, "Schema Attribute") = 0 Then
                        dtext.Text = dtext.Text & "Schema Attribute created or exists" & vbCrLf
                    End If
                    If InStr(dtext.Text, "Schema Class") = 0 Then
                        dtext.Text = dtext.Text & "Schema Class created or exists" & vbCrLf
                    End If
                    Exit For
                End If
                Err.Clear()
                Application.DoEvents()
                If Trim$(myAttrib) <> "" Then
                    If InStr(dtext.Text, "Schema Attribute") = 0 Then
                        dtext.Text = dtext.Text & "Schema Attribute created or exists" & vbCrLf
                    End If

                    myConfigObj.Close()
                    myConfigObj = Nothing
                End If
                If Trim$([myClass]) <> "" Then
                    If InStr(dtext.Text, "Schema Class") = 0 Then
                        dtext.Text = dtext.Text & "Schema Class created or exists" & vbCrLf
                    End If
                    myADObj.Close()
                    myADObj = Nothing
                End If
                Err.Clear()
            Next
            ' Failures are reported only after all five passes.
            If Trim$([myClass]) = "" Then
                dtext.Text = dtext.Text & "Could not create Schema Class" & vbCrLf
            End If
            If Trim$(myAttrib) = "" Then
                dtext.Text = dtext.Text & "Could not create Schema Attribute" & vbCrLf
            End If
        End If
        Application.DoEvents()
        ' The config object step depends only on the partition and SoftToken results, not on the
        ' schema step. No line is logged if it fails.
        If myBool = True And mySoftToken <> "" Then
            For myi = 1 To 5
                Err.Clear()
                myPart = myADEditor.ConfigurationObject("", "DC=SelravioPartition", "", "", False)
                Err.Clear()
                myConfig = myPart.Name
                If Err.Number = 0 And myConfig <> "" Then
                    myPart.Close()
                    Exit For
                End If
                Application.DoEvents()
                myPart.Close()
                myPart = Nothing
                Err.Clear()
            Next
            If myConfig <> "" Then
                dtext.Text = dtext.Text & "Config Object created or exists" & vbCrLf
            End If
        End If

        Me.Cursor = Cursors.Default
        Cursor.Current = Cursors.Default
        myADEditor.CreationMode = False
        dtext.Enabled = True
        Button5.Enabled = True


        Err.Clear()
    End Sub
End Class
End Namespace
