' Records the payload size of each screenset before and after compression and appends one
' formatted row per call to a per-session text file in the temp folder. CalculateBytes keeps
' module-wide running totals and a row counter, shared by every session in the process and updated
' with Interlocked. It builds the row and passes it to LogPerformanceMessage, which creates the
' file with a header row on first use. Both methods return at once unless
' LoggingPerformanceRequired is True.
Imports System.ServiceModel
Imports System.IO

Public Module Helper
    ''' <summary>
    ''' Row number: it is incremented for names starting with "STC" and for names starting with
    ''' neither "STC" nor "S2C", so "S2C" rows do not advance it.
    ''' </summary>
    Private Count As Integer
    Private CumBeforeCompress As Integer
    Private CumAfterCompress As Integer
    Private CumOriginalSize As Integer

    Public LoggingPerformanceRequired As Boolean = False

    'Logs performance messages for the service
    Public Sub LogPerformanceMessage(Session As Object, MessageToLog As Object)
        If LoggingPerformanceRequired = False Then
            Exit Sub
        End If
        Dim DebugLoggingWriter As StreamWriter = Nothing
        ' Manage the logging log file
        Dim LoggingPerformanceFileName As String = Path.GetTempPath + "SYSPROCOMMLog_" + Session + "_Server.txt"
        ' This check and the header write sit outside the Try, so an error here reaches the
        ' caller.
        If File.Exists(LoggingPerformanceFileName) = False Then
            ' INitialise the file if it does not exist as this is the first write to the file in the current timelapse
            File.WriteAllText(LoggingPerformanceFileName, "Count Time         ScreensetName                           Orig   B/Comp   A/Comp  Saved%  CumOrig CumB/Comp CumA/Comp CumSaved%" + Environment.NewLine)
        End If
        Try
            ' True opens the file in append mode, so each row goes after the header and earlier
            ' rows.
            DebugLoggingWriter = New StreamWriter(LoggingPerformanceFileName, True)
            DebugLoggingWriter.WriteLine(MessageToLog)
            DebugLoggingWriter.Close()

        Catch ex As Exception
            ' ignore errors attempting to write message
        Finally
            ' Closes the writer again in case WriteLine threw before the Close above.
            If DebugLoggingWriter IsNot Nothing Then DebugLoggingWriter.Close()
        End Try

    End Sub

    'Logging bytes of screens and stuff
    Public Sub CalculateBytes(Session As String, ScreenSetName As String, OriginalSize As Integer, BeforeCompress As Integer, AfterCompress As Integer)
        Dim SavingPercentage As Integer
        If LoggingPerformanceRequired = False Then
            Exit Sub
        End If
        Try
            ' Work out the savings for all screens, except static screens which would constitute a large percentage of the saving
            If Not ScreenSetName.StartsWith("STC") Then
                Threading.Interlocked.Add(CumOriginalSize, OriginalSize)
                Threading.Interlocked.Add(CumBeforeCompress, BeforeCompress)
                Threading.Interlocked.Add(CumAfterCompress, AfterCompress)
                ' percentage Saving = (CumOriginalsize -CumCompsize)/CumOriginalsize * 100 
                SavingPercentage = CInt(Math.Round((CumOriginalSize - CumAfterCompress) / CumOriginalSize * 100, 0))
                If Not ScreenSetName.StartsWith("S2C") Then
                    Threading.Interlocked.Increment(Count)
                End If
            End If
            Dim SavingPercentageMessage As Integer
            ' Example: 400 original and 100 after compression give 75. An OriginalSize of zero
            ' makes CInt throw, and the empty Catch then drops the row.
            SavingPercentageMessage = CInt(Math.Round((OriginalSize - AfterCompress) / OriginalSize * 100, 0))


            If ScreenSetName.StartsWith("STC") Then
                Threading.Interlocked.Increment(Count)
                ' "STC" rows carry only the per-call columns, with no cumulative fields.
                LogPerformanceMessage(Session, String.Format("{0} {1} {2} {3} {4} {5} {6}% ", Count.ToString("D5"), Now.ToString("hh:mm:ss.fff"), ScreenSetName.PadRight(35), OriginalSize.ToString.PadLeft(8), BeforeCompress.ToString.PadLeft(8), AfterCompress.ToString.PadLeft(8), SavingPercentageMessage.ToString.PadLeft(6)))
            Else
                If ScreenSetName.StartsWith("S2C") Then
                    ' "S2C" rows print dashes where the row number would go.
                    LogPerformanceMessage(Session, String.Format("{0} {1} {2} {3} {4} {5} {6}% {7}  {8}  {9}   {10}%", "-----", Now.ToString("hh:mm:ss.fff"), ScreenSetName.PadRight(35), OriginalSize.ToString.PadLeft(8), BeforeCompress.ToString.PadLeft(8), AfterCompress.ToString.PadLeft(8), SavingPercentageMessage.ToString.PadLeft(6), CumOriginalSize.ToString.PadLeft(8), CumBeforeCompress.ToString.PadLeft(8), CumAfterCompress.ToString.PadLeft(8), SavingPercentage.ToString.PadLeft(6)))
                Else
                    LogPerformanceMessage(Session, String.Format("{0} {1} {2} {3} {4} {5} {6}% {7}  {8}  {9}   {10}%", Count.ToString("D5"), Now.ToString("hh:mm:ss.fff"), ScreenSetName.PadRight(35), OriginalSize.ToString.PadLeft(8), BeforeCompress.ToString.PadLeft(8), AfterCompress.ToString.PadLeft(8), SavingPercentageMessage.ToString.PadLeft(6), CumOriginalSize.ToString.PadLeft(8), CumBeforeCompress.ToString.PadLeft(8), CumAfterCompress.ToString.PadLeft(8), SavingPercentage.ToString.PadLeft(6)))
                End If
            End If


        Catch ex As Exception
        End Try

    End Sub

End Module
