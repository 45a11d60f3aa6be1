''' <summary>
''' One window drives the card's credential provider. The three masked PIN boxes decide through
''' CheckFields whether Change is enabled. Change reads the stored credentials with the old PIN and
''' stores them again under the new PIN. Serials fills the list with card serial numbers. Every
''' handler runs under On Error Resume Next, so a failing statement is skipped and Err is checked or
''' cleared afterwards.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        ' Change starts disabled because the PIN boxes are still empty; only CheckFields turns it
        ' on.
        Button1.Enabled = False
        Text = Translate(Text)
        Err.Clear()
    End Sub
    Private Sub CheckFields()
        On Error Resume Next
        ' Change is enabled only when old, new and repeated PIN are all non-empty and the new PIN
        ' equals its repeat; user and domain are not checked, and the old PIN is never compared
        ' with the new one.
        If Not TextBox1.Text = "" And Not TextBox2.Text = "" And Not TextBox3.Text = "" Then
            If TextBox2.Text = TextBox3.Text Then
                Button1.Enabled = True
            Else
                Button1.Enabled = False
            End If
        Else
            Button1.Enabled = False
        End If
        Err.Clear()
    End Sub
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        On Error Resume Next
        ' Setting Handled to True swallows the keystroke, so only characters accepted by
        ' IsNumberChar reach the old-PIN box; the other two PIN boxes use the same filter.
        If IsNumberChar(e.KeyChar) Then
            e.Handled = False
        Else
            e.Handled = True
        End If
        Err.Clear()
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        On Error Resume Next
        ' Each PIN box re-runs CheckFields on every text change, including changes made from code
        ' after a successful PIN change.
        CheckFields()
        Err.Clear()
    End Sub

    Private Sub TextBox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox3.KeyPress
        On Error Resume Next
        If IsNumberChar(e.KeyChar) Then
            e.Handled = False
        Else
            e.Handled = True
        End If
        Err.Clear()
    End Sub

    Private Sub TextBox3_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox3.TextChanged
        On Error Resume Next
        CheckFields()
        Err.Clear()
    End Sub

    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        On Error Resume Next
        If IsNumberChar(e.KeyChar) Then
            e.Handled = False
        Else
            e.Handled = True
        End If
        Err.Clear()
    End Sub

    Private Sub TextBox2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox2.TextChanged
        On Error Resume Next
        CheckFields()
        Err.Clear()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        Dim card As Object = Nothing
        Dim name As String = ""
        Dim result As String
        Dim newpin As String = ""
        result = ""
        ' All inputs, including the whole group box with Serials, stay disabled while the provider
        ' calls run, so the fields cannot change mid-operation.
        Button1.Enabled = False
        TextBox1.Enabled = False
        TextBox2.Enabled = False
        TextBox3.Enabled = False
        TextBox4.Enabled = False
        TextBox5.Enabled = False
        GroupBox1.Enabled = False
        Err.Clear()
        ' Creation falls back in a fixed order: the helper first, then CreateObject with the same
        ' ProgID, then the second ProgID. Each failure is logged with its own number.
        card = CreateCOMObject("SelravioCredentialsDLL.provider", True, "", "provider")
        If Err.Number <> 0 Then
            Logge("Error 1: " & Err.Description, False, "")
            Err.Clear()
            card = CreateObject("SelravioCredentialsDLL.provider")
            If Err.Number <> 0 Then
                Logge("Error 2: " & Err.Description, False, "")
                Err.Clear()
                card = CreateObject("SelravioCredentials.provider")
                If Err.Number <> 0 Then
                    Logge("Error 3: " & Err.Description, False, "")
                End If
            End If
        Else
            ' If reading info raises, Resume Next continues into the Then branch, which is why its
            ' first step checks Err. The helper's object is kept only when info is positive and no
            ' error occurred.
            If card.info > 0 Then
                If Err.Number <> 0 Then
                    Logge("Error 4: " & Err.Description, False, "")
                    Err.Clear()
                    card = CreateObject("SelravioCredentialsDLL.provider")
                    If Err.Number <> 0 Then
                        Logge("Error 5: " & Err.Description, False, "")
                        Err.Clear()
                        card = CreateObject("SelravioCredentials.provider")
                        If Err.Number <> 0 Then
                            Logge("Error 6: " & Err.Description, False, "")
                        End If
                    End If
                End If
            Else
                ' A non-positive info discards the helper's object and recreates the provider
                ' through CreateObject.
                Err.Clear()
                card = CreateObject("SelravioCredentialsDLL.provider")
                If Err.Number <> 0 Then
                    Logge("Error 7: " & Err.Description, False, "")
                    Err.Clear()
                    card = CreateObject("SelravioCredentials.provider")
                    If Err.Number <> 0 Then
                        Logge("Error 8: " & Err.Description, False, "")
                    End If
                End If
            End If
        End If
        ' If every creation failed, card is Nothing. This call and the read below then raise, and
        ' the read's error leads to the failure box at the outer Else.
        card.UseSerialNumberOnly = True
        Err.Clear()
        ' The indexed property is read with the trimmed user, the trimmed domain and the untrimmed
        ' old PIN. A reply containing "emptypass" in any letter case counts as failure.
        result = Trim(card.SerialCredentials(Trim(TextBox5.Text), Trim(TextBox4.Text), TextBox1.Text))
        If Err.Number = 0 Then
            If InStr(LCase(result), "emptypass") = 0 Then
                If InStr(result, "|") > 0 Then
                    name = Split(result, "|")(1)
                    TextBox4.Text = ""
                    TextBox5.Text = Split(result, "|")(0)
                    If InStr(TextBox5.Text, "\") > 0 Then
                        TextBox4.Text = Split(TextBox5.Text, "\")(0)
                        TextBox5.Text = Split(TextBox5.Text, "\")(1)
                    End If
                    If Not name = "" Then
                        ' The second field read with the old PIN is written back under the same
                        ' user and domain, now indexed by the new PIN.
                        card.SerialCredentials(Trim(TextBox5.Text), Trim(TextBox4.Text), TextBox2.Text) = name
                        result = ""
                        result = Trim(card.SerialCredentials(Trim(TextBox5.Text), Trim(TextBox4.Text), TextBox2.Text))
                        ' The new PIN is verified by reading back and comparing the second field.
                        ' A reply without "|" makes the index fail, leaves newpin empty and so
                        ' reports failure.
                        newpin = Split(result, "|")(1)
                        If newpin = name Then
                            ' On success the new PIN moves into the old-PIN box and the old PIN
                            ' fills both new-PIN boxes. Pressing Change again would therefore
                            ' switch back.
                            result = TextBox3.Text
                            TextBox2.Text = TextBox1.Text
                            TextBox3.Text = TextBox1.Text
                            TextBox1.Text = result
                            MsgBox("PIN change OK", MsgBoxStyle.Information, "OK")
                        Else
                            MsgBox("PIN change NOT OK", MsgBoxStyle.Critical, "Not OK")
                        End If
                    Else
                        MsgBox("PIN change NOT OK", MsgBoxStyle.Critical, "Not OK")
                    End If
                Else
                    MsgBox("PIN change NOT OK", MsgBoxStyle.Critical, "Not OK")
                End If
            Else
                MsgBox("PIN change NOT OK", MsgBoxStyle.Critical, "Not OK")
            End If
        Else
            MsgBox("PIN change NOT OK", MsgBoxStyle.Critical, "Not OK")
        End If
        ' A failed disconnect, as when card is Nothing, is skipped. All inputs are re-enabled
        ' whatever the outcome.
        card.disconnect()
        card = Nothing
        Button1.Enabled = True
        TextBox1.Enabled = True
        TextBox2.Enabled = True
        TextBox3.Enabled = True
        TextBox4.Enabled = True
        TextBox5.Enabled = True
        GroupBox1.Enabled = True
        Err.Clear()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        On Error Resume Next
        ' The array starts empty, so a failing CardSerialNumbers call leaves it empty and the list
        ' stays cleared.
        Dim cardSerials(-1) As String
        Dim card As Object = Nothing
        ListBox1.Items.Clear()
        Button2.Enabled = False
        Err.Clear()
        ' Creation uses the same fallback chain and error numbers as Change.
        card = CreateCOMObject("SelravioCredentialsDLL.provider", True, "", "provider")
        If Err.Number <> 0 Then
            Logge("Error 1: " & Err.Description, False, "")
            Err.Clear()
            card = CreateObject("SelravioCredentialsDLL.provider")
            If Err.Number <> 0 Then
                Logge("Error 2: " & Err.Description, False, "")
                Err.Clear()
                card = CreateObject("SelravioCredentials.provider")
                If Err.Number <> 0 Then
                    Logge("Error 3: " & Err.Description, False, "")
                End If
            End If
        Else
            If card.info > 0 Then
                If Err.Number <> 0 Then
                    Logge("Error 4: " & Err.Description, False, "")
                    Err.Clear()
                    card = CreateObject("SelravioCredentialsDLL.provider")
                    If Err.Number <> 0 Then
                        Logge("Error 5: " & Err.Description, False, "")
                        Err.Clear()
                        card = CreateObject("SelravioCredentials.provider")
                        If Err.Number <> 0 Then
                            Logge("Error 6: " & Err.Description, False, "")
                        End If
                    End If
                End If
            Else
                Err.Clear()
                card = CreateObject("SelravioCredentialsDLL.provider")
                If Err.Number <> 0 Then
                    Logge("Error 7: " & Err.Description, False, "")
                    Err.Clear()
                    card = CreateObject("SelravioCredentials.provider")
                    If Err.Number <> 0 Then
                        Logge("Error 8: " & Err.Description, False, "")
                    End If
                End If
            End If
        End If
        card.UseSerialNumberOnly = True
        cardSerials = card.CardSerialNumbers
        ListBox1.Items.AddRange(cardSerials)
        card.disconnect()
        card = Nothing
        Err.Clear()
        Button2.Enabled = True
        Err.Clear()
    End Sub

End Class
