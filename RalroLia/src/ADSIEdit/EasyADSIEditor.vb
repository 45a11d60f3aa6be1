Namespace ADSIEdit
''' <summary>
''' The easy front over ADSIEditor that the window calls: each call creates an ADSIEditor, which
''' reads the saved directory credentials unless others are given.
''' </summary>
Public Module EasyADSIEditor

    Public Sub SaveUserNameAndPassword(ByVal sUsername As String, ByVal sPassword As String)
        Call New ADSIEditor().SaveUserNameAndPassword(sUsername, sPassword, "")
    End Sub

    ''' <summary>A value stored in the directory under an ID.</summary>
    Public Property SoftTokenSTR(ByVal TokenID As String, Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As String
        Get
            Return New ADSIEditor(ADUsername, ADPassword).SoftTokenSTR(TokenID, "", "DC=SelravioPartition", ADUsername, ADPassword, DoCreate)
        End Get
        Set(ByVal Value As String)
            Dim editor As New ADSIEditor(ADUsername, ADPassword)
            editor.SoftTokenSTR(TokenID, "", "DC=SelravioPartition", ADUsername, ADPassword, DoCreate) = Value
        End Set
    End Property

    ''' <summary>
    ''' An INI file in the directory. Writing stores the file whose path is the value under the
    ''' key (and under its file name). Reading with a path as key fetches the file stored under its
    ''' file name into that path, with Generic/uSNChanged set from the directory, and answers its
    ''' contents ("" where none is stored).
    ''' </summary>
    Public Property INISoftToken(ByVal Key As String, Optional ByVal IsFile As Boolean = True, Optional ByVal ADUsername As String = "", Optional ByVal ADPassword As String = "", Optional ByVal DoCreate As Boolean = False) As String
        Get
            Dim editor As New ADSIEditor(ADUsername, ADPassword)
            Dim TokenID As String = Key
            Dim ToFile As Boolean = IsFile And InStr(Key, "\") > 0
            If ToFile Then TokenID = Split(Split(Key, "\")(UBound(Split(Key, "\"))), ".")(0)
            Dim Content As String = editor.SoftTokenSTR(TokenID, "", "DC=SelravioPartition", ADUsername, ADPassword, DoCreate)
            If ToFile And Content <> "" Then
                IO.File.WriteAllText(Key, Content)
                Call New INIDatei(Key, False, False, Nothing).WertSchreiben("Generic", "uSNChanged", CStr(editor.LastLoadUSN))
            End If
            Return Content
        End Get
        Set(ByVal Value As String)
            SoftTokenSTR(Key, ADUsername, ADPassword, DoCreate) = Value
        End Set
    End Property

End Module
End Namespace
