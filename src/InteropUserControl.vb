Imports System.ServiceModel

''' <summary>
''' Exposed to COM under the given ProgId with an AutoDual class interface, so COM clients can call
''' the public ComVisible methods by name or through the generated dual interface. Each public call
''' builds its own channel factory and channel and tears both down before returning; only the fields
''' below carry state from one call to the next.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), _
System.Runtime.InteropServices.Guid("369f3a9f-1ffe-4260-92b4-2af633ac66e6"), _
System.Runtime.InteropServices.ProgId("SyreVan.InteropUserControl"), _
System.Runtime.InteropServices.ComVisible(True)> _
Public Class InteropUserControl

    ''' <summary>
    ''' Holds the service address. InitServiceEndpoint, RetrieveCurrentSubscribers and
    ''' GetReliableSession write it; the three CallService workers only read it. ServerStartup,
    ''' ServerTransact and CopyFile therefore need one of the first two to have run on this
    ''' instance. Otherwise New Uri("") throws, the worker catches it, and the call returns False
    ''' with the message in Parameter3.
    ''' </summary>
    Dim MainEndPointAddress As String = String.Empty
    Dim MainBinding As String = "NETTCP"

    ''' <summary>
    ''' Parameter1 to Parameter3 and ReturnValue are how a public method hands data to its worker
    ''' thread and gets results back. Because they are shared fields, calls on one instance must not
    ''' overlap.
    ''' </summary>
    Dim Parameter1 As String
    Dim Parameter2 As String
    Dim Parameter3 As String
    Dim ReturnValue As Boolean

    ''' <summary>
    ''' Used for every buffer, message-size and reader-quota limit in CreateClientBinding, so
    ''' message size is effectively bounded only by Integer.MaxValue.
    ''' </summary>
    Dim GENERAL_MAX As Integer = Integer.MaxValue
    Dim GENERAL_MAX_CONNECTIONS As Integer = 500000

    ''' <summary>
    ''' Passed to every ServerCallbackListener and BELMEVELCompression this class creates, so the
    ''' outgoing compression and the callback side are always built with the same setting.
    ''' </summary>
    Dim UseCompression As Boolean = True
    ''' <summary>
    ''' Read by CreateClientBinding when it builds a binding. Its value is therefore whatever the
    ''' last GetReliableSession call returned, or False before any call.
    ''' </summary>
    Dim ReliableSession As Boolean = False

#Region "New functions to fix up the other sessions having problems wih retrieving data. None locking."

    ''' <summary>
    ''' Asks the server to initialise communication and returns its reply string, or "ERROR - " plus
    ''' the exception message. It also stores ServiceEndpoint in MainEndPointAddress for the later
    ''' worker calls.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function InitServiceEndpoint(ServiceEndpoint As String, ServiceParamters As String) As String
        'This is a pure function wrapper that allows the 
        'client to call the server for the setting of the new service endpoint registration 
        'This function needs to be very fast.

        Dim oFactory As Object = Nothing
        Dim oChannel As ISYSPROCOMMServerChannel = Nothing

        Dim pReturnValue As String = String.Empty
        Try

            ' Must run before CreateClientBinding below, because the binding takes its
            ' reliable-session flag from the field this call sets. That call opens a separate
            ' channel to the settings address first.
            ReliableSession = GetReliableSession(ServiceEndpoint)

            Dim pBinding As System.ServiceModel.NetTcpBinding
            Dim pEndpoint As System.ServiceModel.EndpointAddress

            Dim pBindingType As String = String.Empty

            MainEndPointAddress = ServiceEndpoint

            If Not String.IsNullOrEmpty(pBindingType) Then
                MainBinding = pBindingType
            End If

            pBinding = CreateClientBinding()
            pEndpoint = New System.ServiceModel.EndpointAddress(New Uri(MainEndPointAddress))
            ' Passes the listener object directly rather than wrapped in an InstanceContext; the
            ' duplex factory accepts either form of callback.
            oFactory = New System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMServerChannel)(New ServerCallbackListener(UseCompression),
                                                                                         pBinding, pEndpoint)

            ' oFactory is declared As Object, so CreateChannel here and State, Close and Abort in
            ' the Finally block are late-bound calls. The project must allow late binding for this
            ' to compile.
            oChannel = oFactory.CreateChannel()
            oChannel.Open()
            'Set a 30 second timeout to complete this call..
            oChannel.OperationTimeout = TimeSpan.FromSeconds(30)
            pReturnValue = oChannel.InitServerCommunication()
            InitServiceEndpoint = pReturnValue


        Catch ex As Exception
            ' Errors come back in the return string rather than as an exception, so a COM caller
            ' must test for the "ERROR - " prefix.
            InitServiceEndpoint = "ERROR - " & ex.Message
        Finally
            ' Teardown order is channel first, then factory. An Opened object gets a graceful
            ' Close; if Close throws, or the object is in any other state, Abort is used instead.
            ' The outer Try swallows everything, so cleanup never masks the result already
            ' assigned.
            Try
                If Not (oChannel Is Nothing) Then
                    If oChannel.State = ServiceModel.CommunicationState.Opened Then
                        Try
                            oChannel.Close()
                        Catch ex As Exception
                            oChannel.Abort()
                        End Try
                    Else
                        oChannel.Abort()
                    End If
                    oChannel = Nothing
                End If
                If Not (oFactory Is Nothing) Then
                    If (oFactory.State = ServiceModel.CommunicationState.Opened) Then
                        Try
                            oFactory.Close()
                        Catch ex As Exception
                            oFactory.Abort()
                        End Try
                    Else
                        oFactory.Abort()
                    End If
                    oFactory = Nothing
                End If
            Catch ex As Exception

            End Try

        End Try

    End Function

    ''' <summary>
    ''' Same connect, call and teardown sequence as InitServiceEndpoint, but it asks for the current
    ''' subscribers and allows one minute for the call. It also re-queries the reliable-session
    ''' setting and overwrites MainEndPointAddress.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function RetrieveCurrentSubscribers(ServiceEndpoint As String, ServiceParamters As String) As String
        'This is a pure function wrapper that allows the 
        'client to call the server for the current subscribers 
        'This function needs to be very fast.

        Dim oFactory As Object = Nothing
        Dim oChannel As ISYSPROCOMMServerChannel = Nothing

        Dim pReturnValue As String = String.Empty
        Try

            ReliableSession = GetReliableSession(ServiceEndpoint)

            Dim pBinding As System.ServiceModel.NetTcpBinding
            Dim pEndpoint As System.ServiceModel.EndpointAddress

            Dim pBindingType As String = String.Empty

            MainEndPointAddress = ServiceEndpoint

            If Not String.IsNullOrEmpty(pBindingType) Then
                MainBinding = pBindingType
            End If

            pBinding = CreateClientBinding()
            pEndpoint = New System.ServiceModel.EndpointAddress(New Uri(MainEndPointAddress))
            oFactory = New System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMServerChannel)(New ServerCallbackListener(UseCompression),
                                                                                         pBinding, pEndpoint)

            oChannel = oFactory.CreateChannel()
            oChannel.Open()
            'Set a 1 minute timeout to complete this call..
            oChannel.OperationTimeout = TimeSpan.FromMinutes(1)
            pReturnValue = oChannel.RetrieveCurrentSubscribers()
            RetrieveCurrentSubscribers = pReturnValue


        Catch ex As Exception
            RetrieveCurrentSubscribers = "ERROR - " & ex.Message
        Finally
            Try
                If Not (oChannel Is Nothing) Then
                    If oChannel.State = ServiceModel.CommunicationState.Opened Then
                        Try
                            oChannel.Close()
                        Catch ex As Exception
                            oChannel.Abort()
                        End Try
                    Else
                        oChannel.Abort()
                    End If
                    oChannel = Nothing
                End If
                If Not (oFactory Is Nothing) Then
                    If (oFactory.State = ServiceModel.CommunicationState.Opened) Then
                        Try
                            oFactory.Close()
                        Catch ex As Exception
                            oFactory.Abort()
                        End Try
                    Else
                        oFactory.Abort()
                    End If
                    oFactory = Nothing
                End If
            Catch ex As Exception

            End Try

        End Try

    End Function

    ''' <summary>
    ''' Runs CallServiceStartup on a new thread and blocks on Join until it ends, so the call is
    ''' synchronous for the COM caller. The ByRef arguments go in through the fields and come back
    ''' out of them.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function ServerStartup(ByRef Parameter1 As String, ByRef Parameter2 As String, ByRef Parameter3 As String) As Boolean
        'This function call starts off the ServerStartup and waits for until all the ServerReply Messages are returned.

        Try
            Me.Parameter1 = Parameter1
            Me.Parameter2 = Parameter2
            Me.Parameter3 = Parameter3

            ' The worker catches its own exceptions and reports them through ReturnValue and
            ' Parameter3. This outer Catch only sees failures in creating, starting or joining the
            ' thread.
            Dim workerThread As New System.Threading.Thread(New Threading.ThreadStart(AddressOf CallServiceStartup))
            workerThread.Start()
            workerThread.Join()

            Parameter1 = Me.Parameter1
            Parameter2 = Me.Parameter2
            Parameter3 = Me.Parameter3

            ' After a successful worker run, the three ByRef strings hold the values the callback
            ' listener received, not the values the caller passed in.
            ServerStartup = ReturnValue

        Catch ex As Exception
            Me.Parameter3 = ex.Message
            ServerStartup = False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Same thread-and-join pattern as ServerStartup, with CallServiceTransact doing the work. That
    ''' worker may block for up to the 10-hour operation timeout.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function ServerTransact(ByRef Parameter1 As String, ByRef Parameter2 As String, ByRef Parameter3 As String) As Boolean
        'This function call starts off the ServerTransact and waits for until all the ServerReply Messages are returned.

        Try
            Me.Parameter1 = Parameter1
            Me.Parameter2 = Parameter2
            Me.Parameter3 = Parameter3

            Dim workerThread As New System.Threading.Thread(New Threading.ThreadStart(AddressOf CallServiceTransact))
            workerThread.Start()
            'Wait until the thread has completed.
            workerThread.Join()

            Parameter1 = Me.Parameter1
            Parameter2 = Me.Parameter2
            Parameter3 = Me.Parameter3

            ServerTransact = ReturnValue

        Catch ex As Exception
            Me.Parameter3 = ex.Message
            ServerTransact = False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Same thread-and-join pattern, with CallServiceCopyFile doing the work. Parameter3 selects
    ''' the copy direction, and Parameter2 lists the file pairs.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function CopyFile(ByRef Parameter1 As String, ByRef Parameter2 As String, ByRef Parameter3 As String) As Boolean
        'This function call starts off the CopyFile and waits for until all the ServerReply Messages are returned.

        Try
            Me.Parameter1 = Parameter1
            Me.Parameter2 = Parameter2
            Me.Parameter3 = Parameter3

            Dim workerThread As New System.Threading.Thread(New Threading.ThreadStart(AddressOf CallServiceCopyFile))
            workerThread.Start()
            'Wait until the thread has completed.
            workerThread.Join()

            Parameter1 = Me.Parameter1
            Parameter2 = Me.Parameter2
            Parameter3 = Me.Parameter3

            CopyFile = ReturnValue

        Catch ex As Exception
            Me.Parameter3 = ex.Message
            CopyFile = False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Sends the three startup strings to the server and then waits on the callback listener. The
    ''' results copied into the fields are those read from the listener after WaitForCallback
    ''' returns.
    ''' </summary>
    Private Sub CallServiceStartup()
        'We define the ServiceModel data types
        Dim oFactory As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMServerChannel) = Nothing
        Dim oChannel As ISYSPROCOMMServerChannel = Nothing

        Try
            ' A new listener per call means callback results from one request cannot leak into the
            ' next; the factory's InstanceContext routes server callbacks to this object.
            Dim oSYSPROCOMMCallBack As New ServerCallbackListener(UseCompression)
            'Build up the calling functionality
            Dim pEndpoint As New System.ServiceModel.EndpointAddress(New Uri(MainEndPointAddress))
            Dim pBinding As System.ServiceModel.NetTcpBinding

            pBinding = CreateClientBinding()

            oFactory = New System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMServerChannel)(New InstanceContext(oSYSPROCOMMCallBack),
                                                                                          pBinding, pEndpoint)


            'On 3.0 Framework, networking open/close is manually done

            oChannel = oFactory.CreateChannel()
            oChannel.Open()

            'Set a 1 minute timeout to complete this call..
            oChannel.OperationTimeout = TimeSpan.FromMinutes(1)

            'Call the server routine.
            oChannel.ServerStartup(Parameter1, Parameter2, Parameter3)

            ' ServerStartup's return value is ignored. Success here means the call and the wait
            ' both finished without an exception; the server's answer is in the listener's fields.
            oSYSPROCOMMCallBack.WaitForCallback()

            Parameter1 = oSYSPROCOMMCallBack.Parameter1
            Parameter2 = oSYSPROCOMMCallBack.Parameter2
            Parameter3 = oSYSPROCOMMCallBack.Parameter3

            ReturnValue = True

        Catch ex As Exception
            ' On failure the caller gets Nothing in Parameter1 and Parameter2 and only the
            ' exception message in Parameter3.
            Parameter1 = Nothing
            Parameter2 = Nothing
            Parameter3 = ex.Message
            ReturnValue = False
        Finally
            Try
                If Not (oChannel Is Nothing) Then
                    If oChannel.State = ServiceModel.CommunicationState.Opened Then
                        Try
                            oChannel.Close()
                        Catch ex As Exception
                            oChannel.Abort()
                        End Try
                    Else
                        oChannel.Abort()
                    End If
                    oChannel = Nothing
                End If
                If Not (oFactory Is Nothing) Then
                    If (oFactory.State = ServiceModel.CommunicationState.Opened) Then
                        Try
                            oFactory.Close()
                        Catch ex As Exception
                            oFactory.Abort()
                        End Try
                    Else
                        oFactory.Abort()
                    End If
                    oFactory = Nothing
                End If
            Catch ex As Exception

            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Compresses Parameter2 and sends it with Parameter1 and Parameter3 through ServerTransact.
    ''' Only when the server accepts does it wait for the callback and take the listener's three
    ''' strings as results. It can optionally record byte counts first.
    ''' </summary>
    Private Sub CallServiceTransact()
        'We define the ServiceModel data types
        Dim oFactory As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMServerChannel) = Nothing
        Dim oChannel As ISYSPROCOMMServerChannel = Nothing

        Try
            Dim oSYSPROCOMMCallBack As New ServerCallbackListener(UseCompression)
            'Build up the calling functionality
            Dim pEndpoint As New System.ServiceModel.EndpointAddress(New Uri(MainEndPointAddress))

            Dim pBinding As System.ServiceModel.NetTcpBinding
            pBinding = CreateClientBinding()

            'Build up a timeout that can wait for 7 days to timeout.

            pBinding.ReceiveTimeout = TimeSpan.FromDays(7)
            ' InactivityTimeout only takes effect when CreateClientBinding enabled the reliable
            ' session from the ReliableSession field.
            If pBinding.ReliableSession IsNot Nothing Then pBinding.ReliableSession.InactivityTimeout = TimeSpan.FromHours(10)

            oFactory = New ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMServerChannel)(New InstanceContext(oSYSPROCOMMCallBack),
                                                                                   pBinding, pEndpoint)


            'On 3.0 Framework, networking open/close is manually done

            oChannel = oFactory.CreateChannel()
            oChannel.Open()

            'Set a 10 hour timeout to complete this call..
            oChannel.OperationTimeout = TimeSpan.FromHours(10)

            'Compress the string
            Dim pBELMEVELCompress As New BELMEVELCompression(UseCompression)
            ' Parameter2 is sent as compressed bytes, not as a string. The reply in the listener's
            ' Parameter2 is what comes back to the caller.
            Dim pCompressedMessage As Byte() = pBELMEVELCompress.CompressString(Parameter2)

            ' An "optl=" prefix turns on performance logging. For example, "optl=x;Orders;120;80"
            ' splits into four parts, and CalculateBytes gets Parameter1, "Orders", 120, 80 and
            ' the compressed length. Fewer than four parts or non-numeric counts throw, and the
            ' whole call fails with ReturnValue False. A Nothing Parameter3 also throws here.
            If Parameter3.StartsWith("optl=") = True Then
                'Build up an object for logging the entrance to this channel
                Helper.LoggingPerformanceRequired = True

                ' This method sets Helper.LoggingPerformanceRequired to True but never back to
                ' False. CallServiceCopyFile reads the same flag to decide whether to log file
                ' sizes.
                Dim pNameValue As String() = Parameter3.Split(";")
                Helper.CalculateBytes(Parameter1, pNameValue(1), Integer.Parse(pNameValue(2).Trim), Integer.Parse(pNameValue(3).Trim), pCompressedMessage.Length)
            End If

            ' A False from the server skips the wait entirely. The caller then gets False with its
            ' own three values unchanged, because the fields were never overwritten.
            If oChannel.ServerTransact(Parameter1, pCompressedMessage, Parameter3) Then
                'Wait until the call back from the server occurs
                oSYSPROCOMMCallBack.WaitForCallback()

                Parameter1 = oSYSPROCOMMCallBack.Parameter1 'Table name
                Parameter2 = oSYSPROCOMMCallBack.Parameter2 'XML data message array
                Parameter3 = oSYSPROCOMMCallBack.Parameter3 'Parameter name value pairs

                ReturnValue = True
            Else
                ReturnValue = False
            End If


        Catch ex As Exception
            Parameter1 = Nothing
            Parameter2 = Nothing
            ' Unlike the other workers, this one returns the full exception text, including the
            ' stack trace, in Parameter3.
            Parameter3 = ex.ToString
            ReturnValue = False
        Finally
            Try
                If Not (oChannel Is Nothing) Then
                    If oChannel.State = ServiceModel.CommunicationState.Opened Then
                        Try
                            oChannel.Close()
                        Catch ex As Exception
                            oChannel.Abort()
                        End Try
                    Else
                        oChannel.Abort()
                    End If
                    oChannel = Nothing
                End If
                If Not (oFactory Is Nothing) Then
                    If (oFactory.State = ServiceModel.CommunicationState.Opened) Then
                        Try
                            oFactory.Close()
                        Catch ex As Exception
                            oFactory.Abort()
                        End Try
                    Else
                        oFactory.Abort()
                    End If
                    oFactory = Nothing
                End If
            Catch ex As Exception

            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Transfers files in the direction named by Parameter3, using Parameter2 as a "|"-separated
    ''' list of "first;second" name pairs. For "ServerToClient" and "ServerToCDelet" it reads and
    ''' compresses each local first name and sends the bytes with the second names. For
    ''' "ClientToServer" it sends only the second names and tells the listener to write the returned
    ''' data to the first names.
    ''' </summary>
    Private Sub CallServiceCopyFile()
        'We define the ServiceModel data types
        Dim oFactory As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMServerChannel) = Nothing
        Dim oChannel As ISYSPROCOMMServerChannel = Nothing

        Try
            Dim oSYSPROCOMMCallBack As New ServerCallbackListener(UseCompression)
            'Build up the calling functionality
            Dim pEndpoint As New System.ServiceModel.EndpointAddress(New Uri(MainEndPointAddress))
            Dim pBinding As System.ServiceModel.NetTcpBinding

            pBinding = CreateClientBinding()

            'Build up a timeout that can wait for 7 days to timeout.
            pBinding.ReceiveTimeout = TimeSpan.FromDays(7)
            If pBinding.ReliableSession IsNot Nothing Then pBinding.ReliableSession.InactivityTimeout = TimeSpan.FromHours(10)

            oFactory = New System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMServerChannel)(New InstanceContext(oSYSPROCOMMCallBack),
                                                                                          pBinding, pEndpoint)


            'On 3.0 Framework, networking open/close is manually done

            oChannel = oFactory.CreateChannel()
            oChannel.Open()

            'Set a 10 hour timeout to complete this call..
            oChannel.OperationTimeout = TimeSpan.FromHours(10)

            'Compress the source file.
            Dim pBELMEVELCompression As New BELMEVELCompression(UseCompression)
            Dim pSourceFileContents As Byte()

            Dim pFilenames As List(Of String) = New List(Of String)
            ' Stays Nothing unless Parameter3 is a ServerToClient variant. For "ClientToServer",
            ' or any other value, the server receives Nothing for the contents and only the name
            ' list.
            Dim pSourceFileContentsCompressed As List(Of Byte()) = Nothing
            Dim pFilesToDelete As List(Of String) = New List(Of String)

            If Parameter3 = "ServerToClient" _
            Or Parameter3 = "ServerToCDelet" Then
                'Get all the contents of the file and compress them.
                pSourceFileContentsCompressed = New List(Of Byte())

                ' Empty segments are skipped, so a trailing "|" is harmless. For example,
                ' "a.dat;b.dat|c.dat;d.dat|" reads a.dat and c.dat and sends them under the names
                ' b.dat and d.dat. A segment without ";" throws on index 1 and fails the whole
                ' call.
                Dim pFileNames2 As String() = Parameter2.Split("|")
                Dim pFileName As String
                Dim pPerStartLength As Integer
                Dim pPerEndLength As Integer

                For Each pFileName In pFileNames2
                    If Not String.IsNullOrEmpty(pFileName) Then
                        Dim pFileNameAndTarget As String() = pFileName.Split(";")

                        ' Each whole file is read into memory and compressed before anything is
                        ' sent. pSourceFileContentsCompressed and pFilenames are filled in the
                        ' same order, so index i of one matches index i of the other.
                        pSourceFileContents = System.IO.File.ReadAllBytes(pFileNameAndTarget(0))
                        Dim pSourceFileContentsCompressedTemp As Byte() = pBELMEVELCompression.CompressBytes(pSourceFileContents)

                        If Helper.LoggingPerformanceRequired = True Then
                            ' The "WCP" to "WCF" replacement only changes the name used for
                            ' logging; Parameter1 itself is sent to the server unchanged.
                            Helper.CalculateBytes(Parameter1.Replace("WCP", "WCF"),
                                                  "S2C-" & pFileNameAndTarget(1), pSourceFileContents.Length, pSourceFileContents.Length,
                                                  pSourceFileContentsCompressedTemp.Length)
                            ' Running totals are only accumulated while logging is on. The summary
                            ' entry below reports, for example, 3000 bytes in and 1200 out across
                            ' all files.
                            pPerStartLength += pSourceFileContents.Length
                            pPerEndLength += pSourceFileContentsCompressedTemp.Length
                        End If

                        pSourceFileContentsCompressed.Add(pSourceFileContentsCompressedTemp)
                        pFilenames.Add(pFileNameAndTarget(1))

                        ' Deletion is only queued here. The files are removed after the callback
                        ' reports success, so a failed transfer leaves the source files in place.
                        If Parameter3 = "ServerToCDelet" Then
                            'Delete the file once the server has written it.
                            pFilesToDelete.Add(pFileNameAndTarget(0))
                        End If

                    End If
                Next

                If Helper.LoggingPerformanceRequired = True Then
                    Helper.CalculateBytes(Parameter1.Replace("WCP", "WCF"), "STC-All Files Compacted", pPerStartLength, pPerStartLength,
                    pPerEndLength)
                End If

                'Remove the delet tag...
                Parameter3 = "ServerToClient"

            ElseIf Parameter3 = "ClientToServer" Then
                'Set up the filenames to write to on the client side before the client calls the server.

                oSYSPROCOMMCallBack.FilenamesToWriteTo = New List(Of String)

                Dim pFileNames2 As String() = Parameter2.Split("|")
                Dim pFileName As String
                For Each pFileName In pFileNames2
                    If Not String.IsNullOrEmpty(pFileName) Then
                        Dim pFileNameAndTarget As String() = pFileName.Split(";")
                        ' Paired by position with pFilenames: the i-th name sent to the server
                        ' corresponds to the i-th local file the listener writes.
                        oSYSPROCOMMCallBack.FilenamesToWriteTo.Add(pFileNameAndTarget(0))
                        'Return the alternative filename.
                        pFilenames.Add(pFileNameAndTarget(1))
                    End If
                Next

            End If


            'Call the server routine.
            oChannel.CopyFile(Parameter1, pSourceFileContentsCompressed, pFilenames, Parameter3)


            'Wait until the call back from the server occurs
            oSYSPROCOMMCallBack.WaitForCallback()

            ' Only the listener's ReturnValue gates deletion. A file that fails to delete is
            ' skipped silently, and the worker still reports success.
            If oSYSPROCOMMCallBack.ReturnValue = True Then
                For Each pFileToDelete As String In pFilesToDelete
                    Try
                        System.IO.File.Delete(pFileToDelete)
                    Catch ex As Exception
                        'Do nothing as the file can no longer be found.
                    End Try
                Next
            End If

            Parameter1 = oSYSPROCOMMCallBack.Parameter1 'Table Name
            Parameter2 = oSYSPROCOMMCallBack.Parameter2 'XML data message array
            Parameter3 = oSYSPROCOMMCallBack.Parameter3 'Parameter name value pairs

            ' This worker's own ReturnValue is True whenever no exception occurred, even if the
            ' listener's ReturnValue was False. The caller must inspect the returned strings to
            ' tell the two apart.
            ReturnValue = True

        Catch ex As Exception
            ' The error is logged before the fields are cleared, because the log name is built
            ' from Parameter1.
            Helper.LogPerformanceMessage(Parameter1.Replace("WCP", "WCF"), "ERROR - " & ex.ToString)
            Parameter1 = Nothing
            Parameter2 = Nothing
            Parameter3 = ex.Message.ToString
            ReturnValue = False
        Finally
            Try
                If Not (oChannel Is Nothing) Then
                    If oChannel.State = ServiceModel.CommunicationState.Opened Then
                        Try
                            oChannel.Close()
                        Catch ex As Exception
                            oChannel.Abort()
                        End Try
                    Else
                        oChannel.Abort()
                    End If
                    oChannel = Nothing
                End If
                If Not (oFactory Is Nothing) Then
                    If (oFactory.State = ServiceModel.CommunicationState.Opened) Then
                        Try
                            oFactory.Close()
                        Catch ex As Exception
                            oFactory.Abort()
                        End Try
                    Else
                        oFactory.Abort()
                    End If
                    oFactory = Nothing
                End If
            Catch ex As Exception

            End Try

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Builds a fresh NetTcpBinding on every call: no transport or message security, no port
    ''' sharing or transaction flow, and size limits taken from GENERAL_MAX. Callers may adjust the
    ''' returned binding, as the transact and copy workers do with their timeouts, without affecting
    ''' other calls.
    ''' </summary>
    Private Function CreateClientBinding() As System.ServiceModel.NetTcpBinding
        CreateClientBinding = New System.ServiceModel.NetTcpBinding
        CreateClientBinding.MaxBufferPoolSize = GENERAL_MAX
        CreateClientBinding.MaxBufferSize = GENERAL_MAX
        CreateClientBinding.MaxReceivedMessageSize = GENERAL_MAX
        CreateClientBinding.PortSharingEnabled = False
        CreateClientBinding.TransactionFlow = False
        CreateClientBinding.ListenBacklog = GENERAL_MAX
        CreateClientBinding.MaxConnections = GENERAL_MAX_CONNECTIONS
        'We assume all the readerquotas are going to be large
        CreateClientBinding.ReaderQuotas.MaxStringContentLength = GENERAL_MAX
        ' Depth is the one reader quota kept finite; XML nested deeper than 256 levels is rejected
        ' when read.
        CreateClientBinding.ReaderQuotas.MaxDepth = 256
        CreateClientBinding.ReaderQuotas.MaxArrayLength = GENERAL_MAX
        CreateClientBinding.ReaderQuotas.MaxBytesPerRead = GENERAL_MAX
        'Turn off security
        CreateClientBinding.Security.Mode = System.ServiceModel.SecurityMode.None
        CreateClientBinding.Security.Message.ClientCredentialType = System.ServiceModel.MessageCredentialType.None
        CreateClientBinding.Security.Transport.ProtectionLevel = System.Net.Security.ProtectionLevel.None
        CreateClientBinding.Security.Transport.ClientCredentialType = System.ServiceModel.TcpClientCredentialType.None


        ' Reads the ReliableSession field at build time. A binding made before GetReliableSession
        ' returns uses the previous value, False on a new instance.
        If CreateClientBinding.ReliableSession IsNot Nothing Then CreateClientBinding.ReliableSession.Enabled = ReliableSession

    End Function

    ''' <summary>
    ''' Asks the settings service for "reliableSessionValue" and returns it as a Boolean, or True
    ''' when the value is empty or cannot be obtained or parsed. Like the public calls, it also
    ''' stores ServiceEndpoint in MainEndPointAddress.
    ''' </summary>
    Private Function GetReliableSession(ServiceEndpoint As String) As Boolean
        Dim oFactory As Object = Nothing
        Dim oChannel As ISYSPROCOMMSettingsChannel = Nothing
        Try
            ' This binding is built before the new setting is known, so the settings call itself
            ' uses whatever reliable-session value the previous query left in the field.
            Dim pBinding As System.ServiceModel.NetTcpBinding = CreateClientBinding()
            Dim pEndpoint As System.ServiceModel.EndpointAddress

            Dim pBindingType As String = String.Empty

            MainEndPointAddress = ServiceEndpoint

            If Not String.IsNullOrEmpty(pBindingType) Then
                MainBinding = pBindingType
            End If


            ' The settings service is reached by rewriting the path, so ".../SOAP/Server" becomes
            ' ".../SOAP/Settings". An address without "SOAP/Server" is used unchanged.
            pEndpoint = New System.ServiceModel.EndpointAddress(New Uri(MainEndPointAddress.Replace("SOAP/Server", "SOAP/Settings")))
            ' A plain ChannelFactory is enough here because the settings contract needs no
            ' callback object.
            oFactory = New System.ServiceModel.ChannelFactory(Of ISYSPROCOMMSettingsChannel)(pBinding, pEndpoint)

            oChannel = oFactory.CreateChannel()
            oChannel.Open()
            'Set a 30 second timeout to complete this call..
            oChannel.OperationTimeout = TimeSpan.FromSeconds(30)
            Dim pReturnValue As String = oChannel.GetSettingValue("reliableSessionValue", String.Empty, String.Empty)

            If String.IsNullOrEmpty(pReturnValue) Then
                'Return default value
                Return True
            Else
                ' Boolean.Parse accepts only "True" or "False" in any letter case, with
                ' surrounding spaces allowed. A value such as "1" throws, and the Catch then
                ' returns the default True.
                Return Boolean.Parse(pReturnValue)
            End If

        Catch ex As Exception
            'Return default value
            Return True
        Finally
            Try
                If Not (oChannel Is Nothing) Then
                    If oChannel.State = ServiceModel.CommunicationState.Opened Then
                        Try
                            oChannel.Close()
                        Catch ex As Exception
                            oChannel.Abort()
                        End Try
                    Else
                        oChannel.Abort()
                    End If
                    oChannel = Nothing
                End If
                If Not (oFactory Is Nothing) Then
                    If (oFactory.State = ServiceModel.CommunicationState.Opened) Then
                        Try
                            oFactory.Close()
                        Catch ex As Exception
                            oFactory.Abort()
                        End Try
                    Else
                        oFactory.Abort()
                    End If
                    oFactory = Nothing
                End If
            Catch ex As Exception

            End Try
        End Try
    End Function


End Class
