Imports System.IO
Imports Fenvora
Imports Xunit

''' <summary>
''' EvtaNexLog queues messages and errors and its timer writes them to "path\name".
''' </summary>
Public Class EvtaNexLogTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance gets its own uniquely named folder under the temp path, so repeated or
    ''' parallel runs do not share a log file.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "samnet-log-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' The log's timer writes in the background, so this polls every 100 ms for up to 50 tries
    ''' (about five seconds), then reads once more and returns whatever is there. A timeout
    ''' therefore shows up as a failed assertion.
    ''' </summary>
    Private Function WaitForText(file As String, text As String) As String
        For i = 1 To 50
            If IO.File.Exists(file) AndAlso ReadLog(file).Contains(text) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return ReadLog(file)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The pause lets a pending timer write finish before the folder goes; the recursive delete
        ' also removes any section files.
        Threading.Thread.Sleep(200)
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Throwing and catching gives the exception a stack trace, unlike the ArgumentException that
    ''' is only constructed, so the log is tested with both kinds.
    ''' </summary>
    Private Shared Function Thrown(message As String, inner As Exception) As Exception
        Try
            Throw New InvalidOperationException(message, inner)
        Catch ex As Exception
            Return ex
        End Try
    End Function

    <Fact>
    Public Sub MessagesAndErrorsReachTheFileWithAndWithoutHeader()
        Dim log As New EvtaNexLog("app.log", dir, "SAMnet", "1.2", "Test")
        log.LogMsg("plain line", False)
        log.LogMsg("headed line", True)
        ' The inner exception is logged as its own numbered level, 1 for the outer and 2 for the
        ' inner, as the assertions below expect.
        log.LogError(Thrown("outer failure", Thrown("inner cause", Nothing)), "Sync", True)
        log.LogError(New ArgumentException("made, not thrown"), "Check", True, 0, "room 101")
        ' Waiting is done on the extra text of the entry queued last.
        Dim text = WaitForText(Path.Combine(dir, "app.log"), "room 101")

        ' CR is removed so the check holds for CRLF or LF endings; the unheaded message must come
        ' first, with nothing before it.
        Assert.StartsWith("plain line" & vbLf, text.Replace(vbCr, ""))
        Assert.Matches("EvtaNex \(c\) \S+ \S+ SAMnet 1\.2 Test\r?\nheaded line", text)
        Assert.Matches("SAMnet 1\.2 Test \[Sync\]\r?\n1: Error Description: outer failure", text)
        Assert.Contains("2: Error Description: inner cause", text)
        Assert.Matches("SAMnet 1\.2 Test \[Check\]\r?\n1: Error Description: made, not thrown", text)
        Assert.Contains("Additional Information: room 101", text)
    End Sub

    ' A section added without a file name writes to the generated name under the item's path.
    <Theory>
    <InlineData("ccm.log", "ccm.log")>
    <InlineData("", "evtanex_debug_eCCMIPService.log")>
    Public Sub DebugMessageGoesToItsSectionFileWithPrefix(ByVal sectionFile As String, ByVal written As String)
        ' The section list decides which file each section's debug text goes to; an empty file
        ' name makes the item use a generated name.
        Dim sections As New EvtaNexLog.CLogMessage.CColDebugSections
        sections.AddNew(EvtaNexLog.CLogMessage.EnumLogSection.eCCMIPService, sectionFile)
        Dim item As New EvtaNexLog.CLogMessage("device list read", "app.log", dir, False, EvtaNexLog.CLogMessage.EnumLogSection.eCCMIPService, True, sections)
        ' The file is read straight after WriteLogItem returns, with no polling.
        Assert.True(item.WriteLogItem())
        Assert.Equal("DEBUG-INFO (eCCMIPService): device list read", File.ReadAllText(Path.Combine(dir, written)).TrimEnd())
        ' Debug text goes only to the section file; the main log named in the item is never
        ' created.
        Assert.False(File.Exists(Path.Combine(dir, "app.log")))
    End Sub

    ' With an empty path the log is written to, and deleted from, the current directory.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub DeleteRemovesTheFileAndLogsIt(ByVal inCurrentDirectory As Boolean)
        ' The folder's unique name is reused as the file name, so the current-directory case does
        ' not clash with other runs.
        Dim name = Path.GetFileName(dir) & ".log"
        Dim file = If(inCurrentDirectory, name, Path.Combine(dir, name))
        Dim log As New EvtaNexLog(name, If(inCurrentDirectory, "", dir), "SAMnet", "1.2", "Test")
        log.LogMsg("old line", False)
        WaitForText(file, "old line")
        ' After Delete(False) a new file appears that holds the deletion notice but not the old
        ' line.
        Assert.True(log.Delete(False))
        Dim text = WaitForText(file, "Logfile gelöscht...")
        ' Dispose only removes the temp folder, so the file left in the current directory is
        ' deleted here.
        IO.File.Delete(file)
        Assert.DoesNotContain("old line", text)
    End Sub
End Class
