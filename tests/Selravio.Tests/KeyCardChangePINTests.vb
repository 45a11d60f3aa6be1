' Drives KeyCard_ChangePIN's Form1, where TextBox1 takes the old PIN and TextBox2 and TextBox3
' take the new one twice. Button1 changes the PIN on the card in reader 0, and Button2 lists the
' card serials. The change is checked through the SelravioCredentials.Provider COM object and by
' comparing the raw card.ini.
Imports KeyCard_ChangePIN

Public Class KeyCardChangePINTests

    Private Const AliceCard As String = "Serial=10001;User=alice;Domain=CORP;Secret=S3cret;PIN=1234"

    Private Function OpenForm() As Form1
        Dim f As New Form1
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Sub TypeInto(ByVal box As TextBox, ByVal text As String)
        For Each c As Char In text
            ' Types key by key through TypeChar so the form's key filtering runs; setting Text
            ' directly, as later lines do, bypasses that filtering.
            TypeChar(box, c)
        Next
    End Sub

    <Fact>
    Public Sub PinBoxesTakeDigitsOnlyAndChangeWaitsForMatchingPins()
        Using f = OpenForm()
            TypeInto(f.TextBox1, "1a2")
            Assert.Equal("12", f.TextBox1.Text)
            Assert.False(f.Button1.Enabled)
            TypeInto(f.TextBox2, "99")
            TypeInto(f.TextBox3, "98")
            Assert.False(f.Button1.Enabled)
            f.TextBox3.Text = "99"
            ' Matching new PINs enable Button1 only while the old-PIN box is filled too.
            Assert.True(f.Button1.Enabled)
            f.TextBox1.Text = ""
            Assert.False(f.Button1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ChangeStoresTheCredentialsUnderTheNewPin()
        Dim cards = InsertCard(0, AliceCard)
        Using f = OpenForm()
            f.TextBox1.Text = "1234" : f.TextBox2.Text = "5678" : f.TextBox3.Text = "5678"
            Dim boxes = MessageBoxes(Sub() f.Button1.PerformClick())
            Assert.Equal({"OK|PIN change OK"}, boxes)
            Assert.Equal("alice", f.TextBox5.Text)
            Assert.Equal("CORP", f.TextBox4.Text)
        End Using
        Dim card = CreateObject("SelravioCredentials.Provider")
        Assert.Equal("CORP\alice|S3cret", card.SerialCredentials("alice", "CORP", "5678"))
        ' The old PIN no longer opens the credentials and gets the emptypass answer.
        Assert.Contains("emptypass", card.SerialCredentials("alice", "CORP", "1234"))
    End Sub

    <Fact>
    Public Sub WrongOldPinLeavesTheCardUnchanged()
        Dim cards = InsertCard(0, AliceCard)
        Dim before = IO.File.ReadAllText(IO.Path.Combine(cards, "reader0", "card.ini"))
        Using f = OpenForm()
            f.TextBox1.Text = "1111" : f.TextBox2.Text = "5678" : f.TextBox3.Text = "5678"
            Dim boxes = MessageBoxes(Sub() f.Button1.PerformClick())
            Assert.Equal({"Not OK|PIN change NOT OK"}, boxes)
        End Using
        ' The card file's text is compared whole, so no field may change on a failed attempt.
        Assert.Equal(before, IO.File.ReadAllText(IO.Path.Combine(cards, "reader0", "card.ini")))
    End Sub

    <Fact>
    Public Sub SerialsListsTheCardsPresent()
        Dim cards = InsertCard(0, AliceCard)
        InsertCard(1, "Serial=10002;User=bob;PIN=0000", cards)
        Using f = OpenForm()
            f.Button2.PerformClick()
            ' Serials come in reader order, reader 0 first.
            Assert.Equal({"10001", "10002"}, f.ListBox1.Items.Cast(Of String)())
        End Using
    End Sub

End Class
