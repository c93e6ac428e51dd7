Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports Xunit
Imports SAMnetSrv

' cls_writelog writes queued messages from its timer, collapses repeats, rotates past its size.
Public Class WriteLogTests
    <Fact>
    Public Sub WritesCollapsesRepeatsAndRotates()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "wl" & Guid.NewGuid().ToString("N"))
        Dim logFile As String = Path.Combine(dir, "SAMnetSrv.log")
        Dim log As New cls_writelog(logFile, 1, 3)
        ' The three "two"s in a row give one "two" line and then one "repeated 2 times" line,
        ' written before "three".
        For Each m As String In {"one", "two", "two", "two", "three"}
            log.AddLogMessages(m)
        Next
        WaitFor(Function() File.Exists(logFile) AndAlso ReadLog(logFile).Contains("three"))
        Assert.Equal({"one", "two", "Last LogEntry repeated 2 times", "three"}, File.ReadAllLines(logFile))

        ' An existing archive .1 is expected to move to .2 when the log rotates.
        File.WriteAllText(Path.Combine(dir, "SAMnetSrv.1.log.gz"), "older archive")
        ' A limit of 10 is below the current file's size, so the next write gzips the old log to
        ' .1 and starts a new file.
        log.MaxSize = 10
        log.AddLogMessages("four")
        WaitFor(Function() File.Exists(logFile) AndAlso ReadLog(logFile).Contains("four"))
        Assert.Equal({"four"}, File.ReadAllLines(logFile))
        Assert.Equal("older archive", File.ReadAllText(Path.Combine(dir, "SAMnetSrv.2.log.gz")))
        Using gz As New GZipStream(File.OpenRead(Path.Combine(dir, "SAMnetSrv.1.log.gz")), CompressionMode.Decompress), r As New StreamReader(gz)
            Assert.StartsWith("one", r.ReadToEnd())
        End Using
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Checks cond every 50 ms and throws TimeoutException once the time has passed. The default is
    ''' 10 s, and StartTests passes 60 for the service.
    ''' </summary>
    Friend Shared Sub WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 10)
        Dim deadline As DateTime = Now.AddSeconds(seconds)
        Do Until cond()
            If Now > deadline Then Throw New TimeoutException("condition not met in " & seconds & " s")
            Thread.Sleep(50)
        Loop
    End Sub
End Class
