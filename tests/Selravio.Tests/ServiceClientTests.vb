' Runs ServiceClient.Main on a background thread over simulated card readers, then checks its log
' and the values it leaves in the service, read and written with PipeClient. RunServiceClient
' resets the shared stop flags first and gives Main five seconds to end by itself. It then sets
' UnloadServiceClient and waits, so a leading ended line marks a run that finished on its own.
Imports ServiceClient
Imports Selravio.Library

Public Class ServiceClientTests

    Private ReadOnly User As String = Environment.UserDomainName & "\" & Environment.UserName

    ''' <summary>Runs ServiceClient's Main on the cards in place until it ends by itself or the time is up; answers its log.</summary>
    Private Function RunServiceClient() As String
        Dim data = NewDataFolder()
        ' These flags are shared, and the previous run leaves UnloadServiceClient True, so they
        ' are reset before each start.
        ServiceClient.ServiceClient.UnloadServiceClient = False
        ServiceClient.ServiceClient.StopClientReaderMonitor = False
        ServiceClient.ServiceClient.SplashUnload = False
        Dim t As New Threading.Thread(AddressOf ServiceClient.ServiceClient.Main) With {.IsBackground = True}
        t.Start()
        Dim ended = t.Join(5000)
        ServiceClient.ServiceClient.UnloadServiceClient = True
        t.Join()
        Dim log = IO.File.ReadAllText(IO.Path.Combine(data, "ServiceClient.log"))
        Return If(ended, "ended" & vbLf, "") & log
    End Function

    <Fact>
    Public Sub TheRegisteredI2cCardIsReportedToTheServiceAndAnotherIsNot()
        Assert.True(ServiceStarted)
        ' Registers card ID 04AB for the current user and clears the slot the client fills.
        PipeClient.Main("add:" & User & "_i2c:04AB")
        PipeClient.Main("remove:" & User & "_0")
        InsertCard(0, "Serial=1;Type=i2c;ID=04AB")
        Dim log = RunServiceClient()
        Assert.StartsWith("ended", log)
        Assert.Contains("Found Card with ID: 04AB", log)
        Assert.Equal("04AB", PipeClient.Main("get:" & User & "_0"))
        Assert.Equal("true", PipeClient.Main("get:StopForm"))
        Assert.Equal("false", PipeClient.Main("get:CheckingForAdminCard_0"))
        PipeClient.Main("remove:" & User & "_0")
        InsertCard(0, "Serial=1;Type=i2c;ID=FFFF")
        log = RunServiceClient()
        ' The slot was removed first, so an empty answer shows nothing was reported for FFFF.
        Assert.Contains("Matching Card not found: FFFF", log)
        Assert.Equal("", PipeClient.Main("get:" & User & "_0"))
    End Sub

    <Fact>
    Public Sub TheUsersPkiCardIsReportedAndEachMonitorReadsTheCardIdOfItsOwnReader()
        Assert.True(ServiceStarted)
        ' Clears keys that earlier tests may have left in the service.
        For Each key In {User & "_i2c", User & "_0", "MonitorI2C_" & User, "MonitorPKI_" & User}
            PipeClient.Main("remove:" & key)
        Next
        Dim cards = InsertCard(0, "Serial=77001")
        MakeCertificate(IO.Path.Combine(cards, "reader0", "logon.cer"), "/DC=" & Environment.UserDomainName & "/CN=" & Environment.UserName)
        InsertCard(1, "Serial=10001", cards)
        MakeCertificate(IO.Path.Combine(cards, "reader1", "logon.cer"), "/DC=CORP/CN=alice")
        UCNCardReader = "1"
        Dim other As String = Nothing
        ' UCNCardReader is set on this thread only: another thread reading meanwhile gets no ID,
        ' while this one gets reader 1's serial.
        Dim t As New Threading.Thread(Sub() other = get_UCN())
        t.Start()
        t.Join()
        Assert.Equal("", other)
        Assert.Equal("10001", get_UCN())
        UCNCardReader = ""
        Dim log = RunServiceClient()
        Assert.StartsWith("ended", log)
        Assert.Contains("Found Card with ID: 77001", log)
        Assert.Equal("77001", PipeClient.Main("get:" & User & "_0"))
    End Sub

End Class
