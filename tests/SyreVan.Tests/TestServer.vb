' Starts the server stand-in in this process, on a free port of 127.0.0.1. Under Mono every
' over-the-wire call waits out its channel's Close (about a minute), so those tests sit in classes
' of their own and run side by side, each against a stand-in of its own (Mono's singleton service
' can fail its first calls when they come in together).
<Assembly: CollectionBehavior(MaxParallelThreads:=16)>

Public Module TestServer
    ''' <summary>
    ''' Starts a stand-in of its own and returns its ISYSPROCOMMServer endpoint.
    ''' </summary>
    Public Function NewServer() As String
        NewServer = "net.tcp://127.0.0.1:" & CommServer.Program.Start(FreePort()).BaseAddresses(0).Port & "/SOAP/Server"
    End Function

    Public Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>
    ''' Creates the control by its ProgId and registers the endpoint, as a host does.
    ''' </summary>
    Public Function Connect(Optional ByVal Endpoint As String = Nothing) As Object
        Dim Control As Object = CreateObject("SyreVan.InteropUserControl")
        Assert.StartsWith("Registered session", CStr(Control.InitServiceEndpoint(If(Endpoint, NewServer()), String.Empty)))
        Return Control
    End Function

    Public Function NewFolder() As String
        NewFolder = Path.Combine(Path.GetTempPath(), "SyreVanTest" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(NewFolder)
    End Function
End Module
