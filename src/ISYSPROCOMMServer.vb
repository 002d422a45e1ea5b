' Declares the WCF contracts a client uses: a duplex server contract paired with a callback
' contract, and a separate contract for looking up settings. ServerStartup, ServerTransact and
' CopyFile each return a Boolean, and the callback contract has a one-way method with matching
' parameters for each of them.
Imports System.ServiceModel

''' <summary>
''' CallbackContract makes this contract duplex, so the binding must support callbacks and the
''' client must supply an ISYSPROCOMMServerCallback instance when it creates the channel.
''' </summary>
<ServiceContract(Namespace:="http://SYSPROCOMMServer", CallbackContract:=GetType(ISYSPROCOMMServerCallback))> _
Public Interface ISYSPROCOMMServer
    <OperationContract(Action:="InitServerCommunication")> _
    Function InitServerCommunication() As String

    <OperationContract(Action:="RetrieveCurrentSubscribers")> _
    Function RetrieveCurrentSubscribers() As String

    <OperationContract(Action:="ServerStartup")> _
    Function ServerStartup(ByVal Parameter1 As String, ByVal Parameter2 As String, ByVal Parameter3 As String) As Boolean

    <OperationContract(Action:="ServerTransact")> _
    Function ServerTransact(ByVal Parameter1 As String, ByVal Parameter2 As Byte(), ByVal Parameter3 As String) As Boolean

    <OperationContract(Action:="CopyFile")> _
    Function CopyFile(ByVal Parameter1 As String, ByVal Parameter2 As List(Of Byte()), ByVal Parameter3 As List(Of String), ByVal Parameter4 As String) As Boolean
End Interface

Public Interface ISYSPROCOMMServerCallback

    ''' <summary>
    ''' One-way operations send no reply, so the server does not wait for the client to finish
    ''' handling the callback.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> _
    Sub ServerStartupCallback(ByVal Parameter1 As String, ByVal Parameter2 As String, ByVal Parameter3 As String)

    <OperationContract(IsOneWay:=True)> _
    Sub ServerTransactCallback(ByVal Parameter1 As String, ByVal Parameter2 As Byte(), ByVal Parameter3 As String)

    <OperationContract(IsOneWay:=True)> _
    Sub ServerCopyFileCallback(ByVal Parameter1 As String, ByVal Parameter2 As List(Of Byte()), ByVal Parameter3 As List(Of String), ByVal Parameter4 As String)

End Interface

<ServiceContract(Namespace:="http://SYSPROCOMMSettings")> _
Public Interface ISYSPROCOMMSettings

    ''' <summary>
    ''' Sits in its own namespace and has no callback, so it can be called over a plain
    ''' request-reply channel.
    ''' </summary>
    <OperationContract(Action:="GetSettingValue")> _
    Function GetSettingValue(ByVal SettingName As String, ByVal Parameter1 As String, ByVal Parameter2 As String) As String

End Interface

''' <summary>
''' Client channels: each contract together with the channel's Open, Close, Abort, State and
''' OperationTimeout.
''' </summary>
Public Interface ISYSPROCOMMServerChannel
    Inherits ISYSPROCOMMServer, IClientChannel
End Interface

Public Interface ISYSPROCOMMSettingsChannel
    Inherits ISYSPROCOMMSettings, IClientChannel
End Interface
