' Stand-in for the real communications server, a separate host program that can't be had here. It
' implements the project's own contracts on net.tcp so that InteropUserControl's calls are answered.

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class CommServer
    Implements ISYSPROCOMMServer, ISYSPROCOMMSettings

    Private ReadOnly Subscribers As New List(Of String)

    Private Shared Function Callback() As ISYSPROCOMMServerCallback
        Return OperationContext.Current.GetCallbackChannel(Of ISYSPROCOMMServerCallback)()
    End Function

    Public Function GetSettingValue(ByVal SettingName As String, ByVal Parameter1 As String, ByVal Parameter2 As String) As String Implements ISYSPROCOMMSettings.GetSettingValue
        Return If(ConfigurationManager.AppSettings(SettingName), String.Empty)
    End Function

    Public Function InitServerCommunication() As String Implements ISYSPROCOMMServer.InitServerCommunication
        Return "Registered session " & If(OperationContext.Current.SessionId, Guid.NewGuid.ToString)
    End Function

    Public Function RetrieveCurrentSubscribers() As String Implements ISYSPROCOMMServer.RetrieveCurrentSubscribers
        SyncLock Subscribers
            Return String.Join(";", Subscribers)
        End SyncLock
    End Function

    Public Function ServerStartup(ByVal Parameter1 As String, ByVal Parameter2 As String, ByVal Parameter3 As String) As Boolean Implements ISYSPROCOMMServer.ServerStartup
        SyncLock Subscribers
            Subscribers.Add(Parameter1)
        End SyncLock
        Callback().ServerStartupCallback(Parameter1, Parameter2, String.Empty)
        Return True
    End Function

    Public Function ServerTransact(ByVal Parameter1 As String, ByVal Parameter2 As Byte(), ByVal Parameter3 As String) As Boolean Implements ISYSPROCOMMServer.ServerTransact
        Dim Compression As New BELMEVELCompression(True)
        Callback().ServerTransactCallback(Parameter1, Compression.CompressString(Compression.UncompressString(Parameter2)), String.Empty)
        Return True
    End Function

    Public Function CopyFile(ByVal Parameter1 As String, ByVal Parameter2 As List(Of Byte()), ByVal Parameter3 As List(Of String), ByVal Parameter4 As String) As Boolean Implements ISYSPROCOMMServer.CopyFile
        Dim Compression As New BELMEVELCompression(True)
        Dim Payloads As New List(Of Byte())
        Try
            For i = 0 To Parameter3.Count - 1
                If Parameter4 = "ClientToServer" Then
                    Payloads.Add(Compression.CompressBytes(File.ReadAllBytes(Parameter3(i))))
                Else
                    File.WriteAllBytes(Parameter3(i), Compression.UncompressBytes(Parameter2(i)))
                End If
            Next
            Callback().ServerCopyFileCallback(Parameter1, Payloads, Parameter3, Parameter4)
        Catch ex As Exception
            Callback().ServerCopyFileCallback(Parameter1, Payloads, Parameter3, ex.Message)
        End Try
        Return True
    End Function
End Class

''' <summary>
''' A list of channels that keeps none (see Program.Start).
''' </summary>
Public Class Unlisted
    Inherits SynchronizedCollection(Of Channels.IDuplexSessionChannel)

    Protected Overrides Sub InsertItem(ByVal Index As Integer, ByVal Item As Channels.IDuplexSessionChannel)
    End Sub
End Class

Public Module Program
    ''' <summary>
    ''' Hosts both contracts at net.tcp://127.0.0.1:Port/SOAP/Server and /SOAP/Settings.
    ''' </summary>
    Public Function Start(ByVal Port As Integer) As ServiceHost
        Dim Binding As New NetTcpBinding(SecurityMode.None)
        Binding.MaxReceivedMessageSize = Integer.MaxValue
        Binding.MaxBufferSize = Integer.MaxValue
        Binding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
        Binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
        ' Mono's listener can miss the wake-up for a connection that arrives as it re-arms, and the
        ' transaction layer makes it wait ten minutes before looking again; without that layer it looks
        ' again after ReceiveTimeout, and each dispatcher holds Mono's listener itself (see below).
        Dim Elements As Channels.BindingElementCollection = Binding.CreateBindingElements()
        Elements.Remove(Of Channels.TransactionFlowBindingElement)()
        Dim Listening As New Channels.CustomBinding(Elements) With {.ReceiveTimeout = TimeSpan.FromSeconds(5)}
        Dim Host As New ServiceHost(New CommServer(), New Uri("net.tcp://127.0.0.1:" & Port & "/SOAP/"))
        Host.AddServiceEndpoint(GetType(ISYSPROCOMMServer), Listening, "Server")
        Host.AddServiceEndpoint(GetType(ISYSPROCOMMSettings), Listening, "Settings")
        ' Under Mono's default throttle the listener stops accepting at 10 open sessions.
        Host.Description.Behaviors.Add(New Description.ServiceThrottlingBehavior With {.MaxConcurrentSessions = Integer.MaxValue, .MaxConcurrentCalls = Integer.MaxValue})
        Host.Open()
        ' Mono's net.tcp listener checks each new connection against the channels it accepted, and drops
        ' the connection when one of them is closing just then; given a list that keeps none, it drops none.
        For Each Dispatcher As Dispatcher.ChannelDispatcher In Host.ChannelDispatchers
            Dim Accepted As Reflection.FieldInfo = Dispatcher.Listener.GetType().GetField("accepted_channels", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If Accepted IsNot Nothing Then Accepted.SetValue(Dispatcher.Listener, New Unlisted())
        Next
        Return Host
    End Function

    Sub Main(ByVal Args As String())
        Dim Port As Integer = Integer.Parse(If(Args.Length > 0, Args(0), ConfigurationManager.AppSettings("port")))
        Start(Port)
        Console.WriteLine("Listening on net.tcp://127.0.0.1:" & Port & "/SOAP/Server")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
