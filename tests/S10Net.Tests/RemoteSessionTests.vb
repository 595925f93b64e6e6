Public Class Customer
    Public Property id As Integer
    Public Property name As String
    Public Property since As Date
End Class

Public Class Line
    Public Property item As String
    Public Property shipped As Boolean
    Public Property due As Date
    Public Function Clone() As Object
        Return MemberwiseClone()
    End Function
End Class

''' <summary>
''' RemoteSession against the stand-in service, started in this process on a free loopback port.
''' </summary>
Public Class RemoteSessionTests
    Private Shared Service As Global.RemoteService.Service
    ''' <summary>
    ''' Reading Url first runs StartService, so every test shares one service; Service stays
    ''' reachable so LogoffEndsTheSession can count its open sessions.
    ''' </summary>
    Private Shared ReadOnly Url As String = StartService()

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port; the probe is stopped again so the service
        ' can bind it.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    Private Shared Function StartService() As String
        Dim port As Integer = FreePort()
        Service = New Global.RemoteService.Service("demo", "secret", New String() {"checkorder", "shiporder"})
        Service.Start(port)
        Return "http://127.0.0.1:" & port
    End Function

    Private Function LoggedIn() As RemoteSession
        Dim remote As New RemoteSession(Url)
        Assert.True(remote.Login("demo", "secret"))
        Return remote
    End Function

    Private Function NewCustomer() As Customer
        ' The name holds ",", ";" and "=", the characters the batch format uses as separators, so
        ' the round trip checks that they survive export and import.
        Return New Customer With {.id = 7, .name = "Miller, Smith & Co; Ltd = 50%", .since = New Date(2024, 3, 1)}
    End Function

    <Fact>
    Public Sub LoginOpensASessionAndAWrongPasswordIsRefused()
        Dim remote As New RemoteSession(Url)
        Assert.True(remote.Login("demo", "secret"))
        Assert.False(remote.AnyMessage())
        Dim refused As New RemoteSession(Url)
        Assert.False(refused.Login("demo", "wrong"))
        ' On a refused login the explanation carries the service's raw reply, which starts with
        ' "Error:".
        Assert.Equal("Remote login failed", refused.Messages(0).Message)
        Assert.StartsWith("Error:", refused.Messages(0).Explanation)
    End Sub

    <Fact>
    Public Sub ExecuteNeedsALoginAndAnEmptyBatchSucceeds()
        Dim remote As New RemoteSession(Url)
        remote.RemoteCall("checkorder")
        ' Without a login, Execute returns False and records "Login missing" rather than sending
        ' the queued call.
        Assert.False(remote.Execute())
        Assert.Equal("Login missing", remote.Messages(0).Message)
        ' A logged-in session with nothing queued still gets an "ok:" reply and succeeds.
        Assert.True(LoggedIn().Execute())
    End Sub

    <Fact>
    Public Sub ABatchOfExportsIsAccepted()
        Dim remote As RemoteSession = LoggedIn()
        remote.Export(NewCustomer(), "customer")
        remote.Export(New List(Of Line) From {New Line With {.item = "bolt"}}, "lines")
        Assert.True(remote.Execute())
        Assert.False(remote.AnyMessage())
    End Sub

    <Fact>
    Public Sub RemoteCallAndImportsReadBackTheExports()
        Dim remote As RemoteSession = LoggedIn()
        remote.Export(NewCustomer(), "customer")
        remote.Export(New List(Of Line) From {New Line With {.item = "bolt"}, New Line With {.item = "nut"}}, "lines")
        ' The first batch only stores the exports in the service; the second batch's imports read
        ' them back into fresh objects.
        Assert.True(remote.Execute())
        Dim customer As New Customer
        Dim lines As New List(Of Line)
        remote.RemoteCall("checkorder")
        remote.Import(customer, "customer")
        remote.Import(lines, "lines")
        Assert.True(remote.Execute())
        Assert.False(remote.AnyMessage())
        ' The imported values are set on the objects that were handed to Import, and they appear
        ' once Execute has returned.
        Assert.Equal(7, customer.id)
        Assert.Equal(NewCustomer().name, customer.name)
        Assert.Equal(New Date(2024, 3, 1), customer.since)
        Assert.Equal({"bolt", "nut"}, lines.Select(Function(l) l.item))
    End Sub

    <Fact>
    Public Sub AnEmptyReplyToABatchFailsTheExecute()
        Dim port As Integer = FreePort()
        Dim server As New Net.HttpListener
        server.Prefixes.Add("http://127.0.0.1:" & port & "/programs/smaragd.dll/")
        server.Start()
        ' The first reply acts as a session id for the login, and the second is an empty body with
        ' no "ok:" prefix, so Execute has to report failure.
        Dim answers As Task = Task.Run(Sub()
                                           For Each reply As String In {"session1", ""}
                                               Dim ctx As Net.HttpListenerContext = server.GetContext()
                                               Dim body() As Byte = Text.Encoding.UTF8.GetBytes(reply)
                                               ctx.Response.OutputStream.Write(body, 0, body.Length)
                                               ctx.Response.Close()
                                           Next
                                       End Sub)
        Dim remote As New RemoteSession("http://127.0.0.1:" & port)
        Assert.True(remote.Login("demo", "secret"))
        remote.RemoteCall("checkorder")
        Assert.False(remote.Execute())
        ' Waiting makes sure both requests were answered before the listener stops.
        answers.Wait()
        server.Stop()
    End Sub

    <Fact>
    Public Sub AnImportsFieldListLimitsTheFieldsSet()
        Dim remote As RemoteSession = LoggedIn()
        remote.Export(NewCustomer(), "customer")
        Dim customer As New Customer
        ' With the field list "name", the service returns only that field, so id keeps 0 and since
        ' keeps the default Date.
        remote.Import(customer, "customer", "name")
        Assert.True(remote.Execute())
        Assert.Equal(0, customer.id)
        Assert.Equal(NewCustomer().name, customer.name)
        Assert.Equal(Nothing, customer.since)
    End Sub

    <Fact>
    Public Sub AListWithRepeatedBooleanAndDateValuesReadsBackAsSent()
        Dim first As New Date(2026, 1, 31), second As New Date(2026, 2, 1)
        Dim sent As New List(Of Line) From {
            New Line With {.item = "bolt", .shipped = False, .due = first},
            New Line With {.item = "bolt", .shipped = True, .due = first},
            New Line With {.item = "nut", .shipped = True, .due = second},
            New Line With {.item = "nut", .shipped = False, .due = first}}
        Dim remote As RemoteSession = LoggedIn()
        remote.Export(sent, "lines")
        Dim back As New List(Of Line)
        remote.Import(back, "lines")
        Assert.True(remote.Execute())
        Assert.Equal(sent.Select(Function(l) l.item & l.shipped & l.due.ToString("yyyy-MM-dd")),
                     back.Select(Function(l) l.item & l.shipped & l.due.ToString("yyyy-MM-dd")))
    End Sub

    <Fact>
    Public Sub UnknownMethodsAndNamesNeverExportedGiveErrorMessages()
        Dim remote As RemoteSession = LoggedIn()
        ' checkorder is known and gives no message; cancelorder is unknown, and because the
        ' service numbers every rcl: statement it becomes call 2.
        remote.RemoteCall("checkorder")
        remote.RemoteCall("cancelorder")
        remote.Import(New Customer, "supplier")
        ' Unknown methods and failed imports still let Execute return True; they appear only as
        ' error messages.
        Assert.True(remote.Execute())
        Assert.True(remote.AnyErrorMessage())
        Assert.Equal(2, remote.Messages.Length)
        Assert.Equal("Unknown remote method cancelorder", remote.Messages(0).Message)
        Assert.Equal("Known methods: checkorder, shiporder", remote.Messages(0).Explanation)
        Assert.Equal(2, remote.Messages(0).CallNumber)
        Assert.Contains("supplier", remote.Messages(1).Message)
        ' The failed import of "supplier" was not caused by a remote call, so its call number is
        ' 0.
        Assert.Equal(0, remote.Messages(1).CallNumber)
    End Sub

    <Fact>
    Public Sub LogoffEndsTheSession()
        Dim remote As RemoteSession = LoggedIn()
        Dim open As Integer = Service.Sessions.Count
        Assert.True(remote.Logoff())
        Dim waited As New Stopwatch
        waited.Start()
        ' The service may remove the session only after Logoff returns, so the test polls for up
        ' to five seconds.
        Do While Service.Sessions.Count = open AndAlso waited.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(20)
        Loop
        Assert.Equal(open - 1, Service.Sessions.Count)
        remote.RemoteCall("checkorder")
        ' After logoff the session id is gone, so a new batch is refused until the next Login.
        Assert.False(remote.Execute())
        Assert.Equal("Login missing", remote.Messages(0).Message)
    End Sub

    <Fact>
    Public Sub ResetClearsTheBatchTheMessagesAndTheImports()
        Dim remote As RemoteSession = LoggedIn()
        remote.Import(New Customer, "nobody")
        ' The import of a name that was never exported leaves a message.
        remote.Execute()
        Assert.True(remote.AnyMessage())
        remote.Export(NewCustomer(), "dropped")
        remote.Import(New Customer, "dropped")
        ' Reset drops the queued export and import, the earlier message and Importlist, so
        ' "dropped" never reaches the service and the later import of it fails.
        remote.Reset()
        Assert.False(remote.AnyMessage())
        Assert.Empty(remote.Importlist)
        remote.Import(New Customer, "dropped")
        Assert.True(remote.Execute())
        Assert.Contains("dropped", remote.Messages(0).Message)
    End Sub

End Class
