Imports ServiceClient
Imports Selravio.Library

Public Class ServiceClientTests

    Private ReadOnly User As String = Environment.UserDomainName & "\" & Environment.UserName

    ''' <summary>Runs ServiceClient's Main until it ends by itself or the time is up; answers its log.</summary>
    Private Function RunServiceClient(ByVal card As String) As String
        Assert.True(ServiceStarted)
        Dim data = NewDataFolder()
        InsertCard(0, card)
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
        PipeClient.Main("add:" & User & "_i2c:04AB")
        PipeClient.Main("remove:" & User & "_0")
        Dim log = RunServiceClient("Serial=1;Type=i2c;ID=04AB")
        Assert.StartsWith("ended", log)
        Assert.Contains("Found Card with ID: 04AB", log)
        Assert.Equal("04AB", PipeClient.Main("get:" & User & "_0"))
        Assert.Equal("true", PipeClient.Main("get:StopForm"))
        Assert.Equal("false", PipeClient.Main("get:CheckingForAdminCard_0"))
        PipeClient.Main("remove:" & User & "_0")
        log = RunServiceClient("Serial=1;Type=i2c;ID=FFFF")
        Assert.Contains("Matching Card not found: FFFF", log)
        Assert.Equal("", PipeClient.Main("get:" & User & "_0"))
    End Sub

End Class
