' Receives the server's duplex callbacks, copies their arguments into public fields and releases
' one waiting caller through an AutoResetEvent. The expected order is to set FilenamesToWriteTo if
' a file copy is coming, make the server call, call WaitForCallback, and then read the Parameter
' fields and ReturnValue. The fields are written on the callback thread, so their values apply
' only after the wait returns.
Imports System.Threading
Imports System.ServiceModel

Public Class ServerCallbackListener
    Implements ISYSPROCOMMServerCallback

    ''' <summary>
    ''' Resets itself after releasing one waiter, so each callback satisfies one WaitForCallback; if
    ''' a callback arrives before the wait, the event stays set and the wait returns at once.
    ''' </summary>
    Private ThreadingEventHandler As New AutoResetEvent(False)

#Region "Callbacks"
    Public Parameter1 As String
    Public Parameter2 As String
    Public Parameter3 As String
    Public FilenamesToWriteTo As List(Of String)
    Public ReturnValue As Boolean

    Private UseCompression As Boolean

    Public Sub New(ByVal UseCompression As Boolean)
        Me.UseCompression = UseCompression
    End Sub

    Public Sub ServerStartupCallback(ByVal Parameter1 As String, ByVal Parameter2 As String, ByVal Parameter3 As String) Implements ISYSPROCOMMServerCallback.ServerStartupCallback
        Try

            Me.Parameter1 = Parameter1
            Me.Parameter2 = Parameter2
            Me.Parameter3 = Parameter3

            ' A non-empty Parameter3 carries an error text and sets ReturnValue to False.
            If Not String.IsNullOrEmpty(Parameter3) Then
                ReturnValue = False
            Else
                ReturnValue = True
            End If

            ThreadingEventHandler.Set()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub ServerTransactCallback(ByVal Parameter1 As String, ByVal Parameter2 As Byte(), ByVal Parameter3 As String) Implements ISYSPROCOMMServerCallback.ServerTransactCallback
        Try

            Me.Parameter1 = Parameter1
            Dim BELMEVELCompression As New BELMEVELCompression(UseCompression)
            ' The payload arrives as a compressed block and is stored as a decoded string.
            Me.Parameter2 = BELMEVELCompression.UncompressString(Parameter2)
            Me.Parameter3 = Parameter3

            If Not String.IsNullOrEmpty(Parameter3) Then
                ReturnValue = False
            Else
                ReturnValue = True
            End If

            ThreadingEventHandler.Set()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub ServerCopyFileCallback(ByVal Parameter1 As String, ByVal Parameter2 As List(Of Byte()), ByVal Parameter3 As List(Of String), ByVal Parameter4 As String) Implements ISYSPROCOMMServerCallback.ServerCopyFileCallback
        Try

            Me.Parameter1 = Parameter1
            Dim BELMEVELCompression As New BELMEVELCompression(UseCompression)

            ReturnValue = True
            Me.Parameter3 = Nothing

            If Parameter4 = "ClientToServer" Then

                Try

                    ' Each array is unpacked and written to the file name at the same index, so
                    ' FilenamesToWriteTo needs at least as many entries as Parameter2.
                    For i = 0 To Parameter2.Count - 1
                        System.IO.File.WriteAllBytes(FilenamesToWriteTo(i), BELMEVELCompression.UncompressBytes(Parameter2(i)))
                    Next

                Catch ex As Exception
                    ' A write failure is reported only through Parameter3, and ReturnValue stays
                    ' True.
                    Me.Parameter3 = "ERROR: " & ex.Message
                End Try

            ElseIf Parameter4 = "ServerToClient" Then
                ' This should only happen on process startup, and should be handled by InitServerCommunication
            Else
                ' Direction text that is not recognized is returned in Parameter3 with ReturnValue
                ' set to False.
                Me.Parameter3 = Parameter4
                ReturnValue = False
            End If

            ' Signals in every branch, including ServerToClient, so a waiter is never left blocked
            ' by this callback.
            ThreadingEventHandler.Set()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub WaitForCallback()
        ThreadingEventHandler.WaitOne()
    End Sub
#End Region

End Class
