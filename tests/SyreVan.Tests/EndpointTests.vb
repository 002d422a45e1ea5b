' Registering the endpoint, listing subscribers and starting a session.
Public Class EndpointTests
    <Fact>
    Public Sub RegistersTheEndpoint()
        ' Connect asserts the "Registered session" reply itself, so getting through it is the
        ' whole test.
        Connect()
    End Sub

    <Fact>
    Public Sub NothingListeningGivesErrors()
        Dim Control As Object = CreateObject("SyreVan.InteropUserControl")
        ' FreePort has released this port, so nothing answers there.
        Dim Dead As String = "net.tcp://127.0.0.1:" & FreePort() & "/SOAP/Server"
        ' Both calls report the failed connection as text beginning "ERROR - " instead of raising.
        Assert.StartsWith("ERROR - ", CStr(Control.InitServiceEndpoint(Dead, String.Empty)))
        Assert.StartsWith("ERROR - ", CStr(Control.RetrieveCurrentSubscribers(Dead, String.Empty)))
        Dim P1 As String = "Session", P2 As String = "Data", P3 As String = String.Empty
        ' With no server answering, ServerStartup returns False, sets P1 to Nothing and leaves a
        ' message in P3.
        Assert.False(Control.ServerStartup(P1, P2, P3))
        Assert.Null(P1)
        Assert.False(String.IsNullOrEmpty(P3))
    End Sub
End Class

Public Class SubscriberTests
    <Fact>
    Public Sub ListsTheSubscribersThatStarted()
        Dim Endpoint As String = NewServer()
        Dim Control As Object = Connect(Endpoint)
        Dim Name As String = "Subscriber" & Guid.NewGuid.ToString("N")
        Control.ServerStartup(Name, String.Empty, String.Empty)
        Assert.Contains(Name, CStr(Control.RetrieveCurrentSubscribers(Endpoint, String.Empty)))
    End Sub
End Class

Public Class StartupTests
    <Fact>
    Public Sub HandsBackTheCallbackValues()
        Dim Control As Object = Connect()
        Dim P1 As String = "Startup", P2 As String = "Company=A", P3 As String = String.Empty
        Assert.True(Control.ServerStartup(P1, P2, P3))
        Assert.Equal("Startup", P1)
        Assert.Equal("Company=A", P2)
        Assert.Equal(String.Empty, P3)
    End Sub
End Class
