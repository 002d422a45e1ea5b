' A transaction, and the performance log that "optl=" turns on.
Public Class TransactTests
    <Fact>
    Public Sub CompressedDataComesBackUncompressed()
        Dim Control As Object = Connect()
        ' A hundred repeats of a 16-character row give 1600 characters that compress well.
        Dim Text As String = String.Concat(Enumerable.Repeat("<row>value</row>", 100))
        Dim P1 As String = "Table", P2 As String = Text, P3 As String = String.Empty
        Assert.True(Control.ServerTransact(P1, P2, P3))
        Assert.Equal("Table", P1)
        Assert.Equal(Text, P2)
        Assert.Equal(String.Empty, P3)
    End Sub
End Class

Public Class PerformanceLogTests
    <Fact>
    Public Sub OptlLogsTheTransactionAndLaterCopies()
        Dim Control As Object = Connect()
        Dim Session As String = "Perf" & Guid.NewGuid.ToString("N")
        Dim Folder As String = NewFolder()
        File.WriteAllText(Path.Combine(Folder, "source.txt"), New String("s"c, 500))
        ' A third value starting "optl=" turns on the performance log, and "Orders" is the label
        ' that the transaction's log line must carry.
        Dim P1 As String = Session, P2 As String = "data", P3 As String = "optl=1;Orders;800;700"
        Assert.True(Control.ServerTransact(P1, P2, P3))
        P1 = Session
        P2 = Path.Combine(Folder, "source.txt") & ";" & Path.Combine(Folder, "target.txt")
        P3 = "ServerToClient"
        ' A later copy in the same session goes into the same log.
        Assert.True(Control.CopyFile(P1, P2, P3))

        ' GetTempPath ends in a separator, so plain concatenation gives the path, and a fresh
        ' session name keeps this log apart from other tests' logs.
        Dim Lines As String() = File.ReadAllLines(Path.GetTempPath() & "SYSPROCOMMLog_" & Session & "_Server.txt")
        Assert.StartsWith("Count Time", Lines(0))
        Assert.Contains(" Orders ", Lines(1))
        Assert.Contains(" S2C-" & Path.Combine(Folder, "target.txt"), Lines(2))
        Assert.Contains(" STC-All Files Compacted ", Lines(3))
        ' A header and three entries: the transaction, the copied target and the summary.
        Assert.Equal(4, Lines.Length)
    End Sub
End Class

<CollectionDefinition("Helper", DisableParallelization:=True)>
Public Class HelperCollection
End Class

''' <summary>
''' Runs alone, after the over-the-wire tests, because Helper's count and totals are module-wide.
''' </summary>
<Collection("Helper")>
Public Class HelperTests
    <Fact>
    Public Sub CalculateBytesLogsEachKindOfScreenByItsRule()
        Dim Session As String = "Rules" & Guid.NewGuid.ToString("N")
        ' Set directly, since no "optl=" transaction runs here to turn logging on.
        Helper.LoggingPerformanceRequired = True
        Helper.CalculateBytes(Session, "Screen", 1000, 900, 100)
        Helper.CalculateBytes(Session, "S2C-file", 1000, 1000, 500)
        Helper.CalculateBytes(Session, "STC-All Files Compacted", 1000, 1000, 250)
        ' All-zero sizes write no line, so the file holds a header and three entries.
        Helper.CalculateBytes(Session, "Empty", 0, 0, 0)

        Dim Lines As String() = File.ReadAllLines(Path.GetTempPath() & "SYSPROCOMMLog_" & Session & "_Server.txt")
        Assert.Equal(4, Lines.Length)
        ' The count is module-wide and earlier tests have advanced it, so the test reads its
        ' current value instead of expecting a fixed number.
        Dim Count As Integer = Integer.Parse(Lines(1).Substring(0, 5))
        ' Screen with 1000, 900 and 100 logs 90%.
        Assert.Contains("    90% ", Lines(1))
        ' A file line takes no count, so its count field is dashes, and 1000, 1000 and 500 give
        ' 50%.
        Assert.StartsWith("-----", Lines(2))
        Assert.Contains("    50% ", Lines(2))
        ' The summary takes the next count after the screen line, since the file line used none,
        ' and 1000, 1000 and 250 give 75%.
        Assert.Equal((Count + 1).ToString("D5"), Lines(3).Substring(0, 5))
        Assert.EndsWith("    75% ", Lines(3))
    End Sub
End Class
