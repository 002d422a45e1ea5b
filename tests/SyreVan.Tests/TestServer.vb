' Starts the server stand-in once, in this process, on a free port of 127.0.0.1. Under Mono every
' over-the-wire call waits out its channel's Close (about a minute), so those tests sit in classes
' of their own and run side by side.
<Assembly: CollectionBehavior(MaxParallelThreads:=16)>

Public Module TestServer
    Public ReadOnly Endpoint As String = "net.tcp://127.0.0.1:" & CommServer.Program.Start(FreePort()).BaseAddresses(0).Port & "/SOAP/Server"

    Public Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>
    ''' Creates the control by its ProgId and registers the endpoint, as a host does.
    ''' </summary>
    Public Function Connect() As Object
        Dim Control As Object = CreateObject("SyreVan.InteropUserControl")
        Assert.StartsWith("Registered session", CStr(Control.InitServiceEndpoint(Endpoint, String.Empty)))
        Return Control
    End Function

    Public Function NewFolder() As String
        NewFolder = Path.Combine(Path.GetTempPath(), "SyreVanTest" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(NewFolder)
    End Function
End Module
