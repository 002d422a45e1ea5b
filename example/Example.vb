' Plays the host program's part: creates the control by its ProgId, registers the endpoint, calls
' one function and prints what comes back.
' Usage: Example.exe <endpoint> <function> [Parameter1 Parameter2 Parameter3]
Module Example
    Sub Main(ByVal Args As String())
        Dim Control As Object = CreateObject("SyreVan.InteropUserControl")
        Dim Parameter1 As String = If(Args.Length > 2, Args(2), String.Empty)
        Dim Parameter2 As String = If(Args.Length > 3, Args(3), String.Empty)
        Dim Parameter3 As String = If(Args.Length > 4, Args(4), String.Empty)
        Dim Result As Object = Control.InitServiceEndpoint(Args(0), String.Empty)
        Select Case Args(1)
            Case "RetrieveCurrentSubscribers"
                Result = Control.RetrieveCurrentSubscribers(Args(0), String.Empty)
            Case "ServerStartup"
                Result = Control.ServerStartup(Parameter1, Parameter2, Parameter3)
            Case "ServerTransact"
                Result = Control.ServerTransact(Parameter1, Parameter2, Parameter3)
            Case "CopyFile"
                Result = Control.CopyFile(Parameter1, Parameter2, Parameter3)
        End Select
        Console.WriteLine("Result: " & Result)
        Console.WriteLine("Parameter1: " & Parameter1)
        Console.WriteLine("Parameter2: " & Parameter2)
        Console.WriteLine("Parameter3: " & Parameter3)
    End Sub
End Module
