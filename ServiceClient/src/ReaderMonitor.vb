''' <summary>
''' Polls one card reader for the user of the active terminal session and decides whether the card
''' in it belongs to that user. The constructor stores the reader number, and MonitorReader uses it
''' to pick the reader, its slot in MonClassThreads and the UCNCardReader value. MonitorReader first
''' chooses an i2c or a PKI lookup from preferences stored per user through PipeClient.Main, then
''' reads the card and compares it with the user's stored IDs. On a match it writes the card value
''' under a user_session key and sets the shared global flags that stop all monitoring and unload
''' the client.
''' </summary>
Public Class ReaderMonitor

    ''' <summary>
    ''' Index of the polled reader, passed to the provider and certificate calls and used as the
    ''' MonClassThreads slot cleared when monitoring ends.
    ''' </summary>
    Dim ReaderNumber As Integer = 0

    Public Sub New(Optional ByVal Readerno As Integer = 0)
        ' Errors from logging are ignored so construction always completes and the reader number
        ' is still stored.
        On Error Resume Next
        Logge.LogFileName = "ServiceClient.log"
        Logge.logge("Going to Monitor Reader: " & Readerno & " in Client Session " & Session_ID)
        ReaderNumber = Readerno
        Err.Clear()
    End Sub

    Public Sub MonitorReader()
        ' Errors do not leave the method, so a failed pipe or provider call leaves its variable
        ' empty or False, and the cleanup after the outer If is always reached.
        On Error Resume Next
        Dim iCardID As String = ""
        Dim PkiCardId As String = ""
        Dim i2cid As String = ""
        Dim pkiid As String = ""
        Dim Card_user_isGood As Boolean = False
        Dim ActiveWTSSession As Selravio.Library.WtsApi.WtsSession
        ActiveWTSSession = Selravio.Library.WtsApi.GetActiveSession()
        Dim SessionNo As Integer = Session_ID

        Dim Username_Domain As String = Trim(ActiveWTSSession.UserName)
        Dim CredentialProvider = Nothing
        Dim FoundCardvalue As String = ""
        Dim AuthenticateKey As String = ""
        Dim si As Boolean
        Dim strTmpuser As String = ""
        Dim SkipMonitori2c As Boolean = False
        Dim SkipMonitorPKI As Boolean = False
        Dim sessioncheck As String = ""
        ' When the store reports "true" for this session number, the whole card check below is
        ' skipped.
        sessioncheck = LCase(PipeClient.Main("get:Wait4PKI_" & SessionNo))

        Logge.LogFileName = "ServiceClient.log"

        Logge.logge("Starting MonitorReader")
        Err.Clear()

        ' Every guard must pass. Stop flags set by another monitor thread, or a pending admin card
        ' check, end this call without touching the reader.
        If Not CheckingForAdminCard = "true" And Not sessioncheck = "true" And SplashUnload = False And StopClientReaderMonitor = False And UnloadServiceClient = False And ActiveWTSSession IsNot Nothing Then

            ' Clearing here means the Err.Number check below reflects only creating the provider
            ' and reading info.
            Err.Clear()
            CredentialProvider = CreateObject("SelravioCredentials.Provider")
            If CredentialProvider.info > 0 Then
                If Err.Number = 0 Then
                    If StopClientReaderMonitor = False Then
                        Logge.logge("Entering MonitorReader: " & ReaderNumber)

                        ' The name read at declaration is read again only if it came back empty.
                        If Username_Domain = "" Then
                            Username_Domain = Trim(ActiveWTSSession.UserName)
                        End If
                        ' The domain is prefixed only when a user name exists, so user "alice" in
                        ' domain "CORP" becomes "CORP\alice", the suffix of every per-user key
                        ' below.
                        If Username_Domain <> "" Then
                            If ActiveWTSSession.UserDomain <> "" Then
                                Username_Domain = Trim(ActiveWTSSession.UserDomain) & "\" & Username_Domain
                            End If
                        End If

                        ' A stored I2C preference is checked first, so it wins if both are "true".
                        ' With no stored preference both skip flags stay False and both ID lookups
                        ' below run.
                        If Username_Domain <> "" Then
                            If LCase(PipeClient.Main("get:MonitorI2C_" & Username_Domain)) = "true" Then
                                SkipMonitorPKI = True
                                SkipMonitori2c = False
                            ElseIf LCase(PipeClient.Main("get:MonitorPKI_" & Username_Domain)) = "true" Then
                                SkipMonitorPKI = False
                                SkipMonitori2c = True
                            End If

                        End If

                        If SkipMonitori2c = True And SkipMonitorPKI = True Then
                            SkipMonitorPKI = False
                            SkipMonitori2c = False
                        End If

                        Logge.logge("SkipI2c: " & SkipMonitori2c)
                        Logge.logge("SkipPKI: " & SkipMonitorPKI)

                        If SkipMonitori2c = False Then
                            ' Each source is tried only while the ID is still empty: the pipe
                            ' store, then the I2CS section of UserPass.ini, then get_Stack_i2c_ID.
                            If i2cid = "" Then i2cid = PipeClient.Main("get:" & Username_Domain & "_i2c")
                            If i2cid = "" Then i2cid = INIHandler.ReadValue("I2CS", Username_Domain, "", SelravioPath & "UserPass.ini", 1024)
                            If i2cid = "" Then i2cid = get_Stack_i2c_ID("")
                            ' When an i2c ID exists and PKI was not already skipped, the I2C
                            ' preference is saved so later calls go straight to the i2c check, and
                            ' the PKI lookup below is skipped now.
                            If i2cid <> "" And SkipMonitorPKI = False Then
                                PipeClient.Main("add:MonitorPKI_" & Username_Domain & ":false")
                                PipeClient.Main("add:MonitorI2C_" & Username_Domain & ":true")
                                SkipMonitorPKI = True
                            End If
                        End If
                        If SkipMonitorPKI = False Then
                            ' Fallback order for the PKI ID: logon PKI card, then the UCNs entry,
                            ' then the UCNS section of UserPass.ini.
                            If pkiid = "" Then pkiid = PipeClient.Main("get:" & Username_Domain & "_LogonPKICard")
                            If pkiid = "" Then pkiid = PipeClient.Main("get:" & Username_Domain & "_UCNs")
                            If pkiid = "" Then pkiid = INIHandler.ReadValue("UCNS", Username_Domain, "", SelravioPath & "UserPass.ini", 1024)
                            ' This runs only when no i2c ID was found above, and it saves the PKI
                            ' preference the same way.
                            If pkiid <> "" And SkipMonitori2c = False Then
                                PipeClient.Main("add:MonitorPKI_" & Username_Domain & ":true")
                                PipeClient.Main("add:MonitorI2C_" & Username_Domain & ":false")
                                SkipMonitori2c = True
                            End If
                        End If

                        '!!! Do not read i2c cards during admin auth. We expect a pki card and this could trigger unwanted reader sound
                        If CheckingForAdminCard <> "true" Then
                            If SkipMonitori2c = False Then
                                Logge.logge("Trying to find i2c CardID")
                                ' The provider is released right after the read. No provider call
                                ' follows on this path.
                                iCardID = CredentialProvider.SmartCardNumber(ReaderNumber)
                                CredentialProvider = Nothing
                                If iCardID <> "" Then Logge.logge("Found i2c Card: " & iCardID)
                            End If
                        End If
                        If SkipMonitorPKI = False Then
                            ' The PKI read happens only when the i2c read produced nothing.
                            If iCardID = "" And Not CheckingForAdminCard = "true" Then

                                Logge.LogFileName = "ServiceClient.log"
                                Logge.logge("i2c CardID not found, going to find PKI_ID: " & pkiid)
                                ' UCNCardReader holds this reader's number only for the get_UCN
                                ' call and is reset to "" right after it.
                                UCNCardReader = ReaderNumber
                                iCardID = get_UCN(True)
                                UCNCardReader = ""
                                If iCardID <> "" Then
                                    ' The certificate owner is compared with the session user
                                    ' after Trim and LCase, so "CORP\Alice " matches "corp\alice".
                                    strTmpuser = SelravioCOMWrapper.get_UserOfDefaultCertificate("", ReaderNumber)
                                    Logge.LogFileName = "ServiceClient.log"
                                    Logge.logge("found PKI CardID: " & iCardID & " for User: " & strTmpuser)
                                    If Trim(Username_Domain) <> "" Then
                                        If Trim(LCase(Username_Domain)) = Trim(LCase(strTmpuser)) Then
                                            PkiCardId = iCardID
                                            Card_user_isGood = True
                                            Logge.LogFileName = "ServiceClient.log"
                                            Logge.logge("Card_user_isGood = true")
                                        Else
                                            Logge.LogFileName = "ServiceClient.log"
                                            Logge.logge("Card_User: " & strTmpuser)
                                        End If
                                    Else
                                        Logge.LogFileName = "ServiceClient.log"
                                        Logge.logge("CardID: " & iCardID)
                                    End If
                                End If
                            Else
                                Logge.LogFileName = "ServiceClient.log"
                                Logge.logge("i2c CardID found: " & iCardID)
                            End If
                        End If
                        ' A card whose certificate owner is the session user is accepted without
                        ' comparing IDs.
                        If Card_user_isGood = True Then
                            si = True
                        End If

                        If iCardID <> "" Or Card_user_isGood = True Then

                            ' Otherwise the card read must equal a stored i2c or PKI ID, ignoring
                            ' case and outer spaces; a read "04A1B2" matches a stored "04a1b2".
                            If Card_user_isGood = False Then
                                Logge.logge("found a good card: " & iCardID)
                                si = False
                                If Trim(LCase(iCardID)) = Trim(LCase(i2cid)) Then
                                    Logge.logge("Found matching I2C Card: " & iCardID)
                                    si = True
                                End If
                                If Trim(LCase(iCardID)) = Trim(LCase(pkiid)) Then
                                    Logge.logge("Found matching PKI Card: " & iCardID)
                                    si = True
                                End If
                            Else
                                si = True
                            End If

                            ' On a match the admin check flags are cleared, the card is published
                            ' and the splash entries are reset.
                            If si = True Then
                                FoundCard = "true"
                                PipeClient.Main("add:CheckingForAdminCard_" & SessionNo & ":false")
                                StopAction(-1, "selravio", "null")
                                Logge.logge("Found Card with ID: " & iCardID & " of User: " & Username_Domain & " in Session: " & ActiveWTSSession.SessionId)
                                ' The key joins the user and the session number, for example
                                ' "CORP\alice_2".
                                AuthenticateKey = Username_Domain & "_" & ActiveWTSSession.SessionId
                                FoundCardvalue = iCardID
                                If AuthenticateKey <> "" And FoundCardvalue <> "" Then
                                    PipeClient.Main("add:" & AuthenticateKey & ":" & FoundCardvalue)
                                ElseIf PkiCardId <> "" Then
                                    PipeClient.Main("add:" & AuthenticateKey & ":" & PkiCardId)
                                Else
                                    PipeClient.Main("add:" & AuthenticateKey & ":" & FoundCardvalue)
                                End If
                                Logge.logge("Sending Found Card")
                                ' StopForm is set only after the card value has been written under
                                ' the user_session key.
                                PipeClient.Main("add:StopForm:true")
                                CredentialProvider = Nothing
                                PipeClient.Main("add:CheckingForAdminCard_" & SessionNo & ":false")
                                PipeClient.Main("add:CheckingForAdminCard" & ":false")
                                PipeClient.Main("add:Splash" & SessionNo & ":false")
                                PipeClient.Main("remove:Splash" & SessionNo)
                                Err.Clear()
                                Logge.logge("Will NOT Load Splash but unload Service Client")
                                ' Once these three flags are set, the guard at the top fails for
                                ' every later call, in this thread or another.
                                SplashUnload = True
                                StopClientReaderMonitor = True
                                UnloadServiceClient = True
                            Else
                                Logge.logge("Matching Card not found: " & iCardID)
                            End If
                        Else
                            Logge.logge("CardID in MonitorReader is empty")
                        End If

                    End If
                End If
            End If
        End If
        ' Runs on every path, including when the guard failed, so this reader's slot is freed and
        ' the running monitor count drops by one.
        MonClassThreads(ReaderNumber) = ""
        Logge.logge("Stopping StartReaderMonitor Thread: " & ClientReaderMonitorThreads)
        ClientReaderMonitorThreads = ClientReaderMonitorThreads - 1
        CredentialProvider = Nothing
        Logge.logge("Finishing MonitorReader")
        Err.Clear()

    End Sub

End Class
