' Copying files to and from the server.
Public Class CopyToServerTests
    <Fact>
    Public Sub EachSourceIsWrittenToItsTarget()
        Dim Control As Object = Connect()
        Dim Folder As String = NewFolder()
        File.WriteAllText(Path.Combine(Folder, "a.txt"), "short")
        File.WriteAllText(Path.Combine(Folder, "b.txt"), New String("b"c, 5000))
        ' P1 to P3 are variables because the control hands values back through them, and P2 packs
        ' source;target pairs split by "|".
        Dim P1 As String = "Copy", P3 As String = "ServerToClient"
        Dim P2 As String = Path.Combine(Folder, "a.txt") & ";" & Path.Combine(Folder, "a.out") & "|" &
                           Path.Combine(Folder, "b.txt") & ";" & Path.Combine(Folder, "b.out")
        Assert.True(Control.CopyFile(P1, P2, P3))
        Assert.Equal("short", File.ReadAllText(Path.Combine(Folder, "a.out")))
        Assert.Equal(New String("b"c, 5000), File.ReadAllText(Path.Combine(Folder, "b.out")))
        ' A plain copy leaves its source in place.
        Assert.True(File.Exists(Path.Combine(Folder, "a.txt")))
    End Sub
End Class

Public Class DeleteAfterCopyTests
    <Fact>
    Public Sub ServerToCDeletDeletesTheSources()
        Dim Control As Object = Connect()
        Dim Folder As String = NewFolder()
        File.WriteAllText(Path.Combine(Folder, "a.txt"), "moved")
        Dim P1 As String = "Move", P3 As String = "ServerToCDelet"
        Dim P2 As String = Path.Combine(Folder, "a.txt") & ";" & Path.Combine(Folder, "a.out")
        Assert.True(Control.CopyFile(P1, P2, P3))
        Assert.Equal("moved", File.ReadAllText(Path.Combine(Folder, "a.out")))
        Assert.False(File.Exists(Path.Combine(Folder, "a.txt")))

        ' A source stays when the server could not write its target.
        File.WriteAllText(Path.Combine(Folder, "b.txt"), "kept")
        P1 = "Move" : P3 = "ServerToCDelet"
        P2 = Path.Combine(Folder, "b.txt") & ";" & Path.Combine(Folder, "missing", "b.out")
        Control.CopyFile(P1, P2, P3)
        Assert.Contains("missing", P3)
        ' With the write failed, the source is kept.
        Assert.True(File.Exists(Path.Combine(Folder, "b.txt")))
    End Sub
End Class

Public Class CopyFromServerTests
    <Fact>
    Public Sub EachServerSourceIsWrittenLocally()
        Dim Control As Object = Connect()
        Dim Folder As String = NewFolder()
        File.WriteAllText(Path.Combine(Folder, "server.txt"), New String("c"c, 3000))
        Dim P1 As String = "Fetch", P3 As String = "ClientToServer"
        Dim P2 As String = Path.Combine(Folder, "local.txt") & ";" & Path.Combine(Folder, "server.txt")
        Assert.True(Control.CopyFile(P1, P2, P3))
        Assert.Equal(New String("c"c, 3000), File.ReadAllText(Path.Combine(Folder, "local.txt")))
        ' A successful fetch leaves P3 as Nothing.
        Assert.Null(P3)

        ' A listener that was called back with an error shows none for a later good copy.
        Dim Listener As New ServerCallbackListener(True)
        ' Called directly, without a server, to show that the error text from one callback is
        ' cleared by the next.
        Listener.ServerCopyFileCallback("Fetch", New List(Of Byte()), Nothing, "ERROR: failed")
        Listener.ServerCopyFileCallback("Fetch", New List(Of Byte()), Nothing, "ClientToServer")
        Assert.Null(Listener.Parameter3)
    End Sub
End Class

Public Class MissingServerFileTests
    <Fact>
    Public Sub ServerErrorComesBackInParameter3()
        Dim Control As Object = Connect()
        Dim Folder As String = NewFolder()
        Dim P1 As String = "Fetch", P3 As String = "ClientToServer"
        Dim P2 As String = Path.Combine(Folder, "local.txt") & ";" & Path.Combine(Folder, "missing.txt")
        Control.CopyFile(P1, P2, P3)
        Assert.Contains("missing.txt", P3)
        ' No local file is written when the server sent back no payload.
        Assert.False(File.Exists(Path.Combine(Folder, "local.txt")))
    End Sub
End Class
