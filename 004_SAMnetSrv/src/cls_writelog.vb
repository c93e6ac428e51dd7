' Buffers log lines from any thread in a queue and appends them to one file on a timer, rotating
' the file into numbered gzip archives when it grows too large. Callers only enqueue through
' AddLogMessages. Timer_Elapsed drains the queue under the same lock and hands each entry to
' write_log. write_log checks the size, archives through ArchiveFile, LogRotate and Compress, then
' appends the entry. Consecutive identical entries collapse into a repeat count, and writing
' starts as soon as the constructor creates the timer.
Imports System.IO
Imports System.Threading


Public Class cls_writelog

    ''' <summary>
    ''' Pending entries in arrival order; they are read and cleared only while lockObject is held.
    ''' </summary>
    Private logmessages As Queue
    Dim lockObject As New Object

    Private m_logfile As String
    Private Const DEFAULT_MAXSIZE As Integer = 10485760
    Private Const DEFAULT_MAXARCHIVCOUNT As Integer = 999
    Private m_maxsize As Integer
    Private m_maxArchiveCount As Integer
    Dim Timer As System.Threading.Timer

    Public Sub New(ByVal logfile As String, ByVal maxsizeMB As Integer)
        MyClass.New(logfile, maxsizeMB, DEFAULT_MAXARCHIVCOUNT)
    End Sub

    Public Sub New(ByVal logFile As String, ByVal maxsizeMB As Integer, ByVal maxArchive As Integer)
        Dim callback As New TimerCallback(AddressOf Timer_Elapsed)
        Dim autoEvent As New AutoResetEvent(False)

        m_logfile = logFile
        ' The limit in bytes is maxsizeMB times DEFAULT_MAXSIZE, so 2 gives 20971520; a value of 0
        ' or less turns off archiving in write_log.
        m_maxsize = maxsizeMB * DEFAULT_MAXSIZE
        m_maxArchiveCount = maxArchive

        logmessages = New Queue
        ' Due time and period are both 1 ms, so the queue is polled about every millisecond on a
        ' thread-pool thread; Timer_Elapsed ignores the state object.
        Timer = New System.Threading.Timer(callback, autoEvent, 1, 1)
    End Sub

    Public Property MaxArchiveCount() As Integer
        Get
            Return m_maxArchiveCount
        End Get
        Set(ByVal value As Integer)
            m_maxArchiveCount = value
        End Set
    End Property

    Public Property MaxSize() As Integer
        Get
            Return m_maxsize
        End Get
        Set(ByVal Size As Integer)
            m_maxsize = Size
        End Set
    End Property

    Public ReadOnly Property LogFile() As String
        Get
            Return m_logfile
        End Get
    End Property

    Public Sub AddLogMessages(ByVal msg As String)
        SyncLock lockObject
            logmessages.Enqueue(msg)
        End SyncLock
    End Sub

    Private Sub write_log(ByVal logentry As String)
        ' Static locals keep their values across calls for this instance, so duplicate detection
        ' spans timer ticks.
        Static LastMessage As String = String.Empty
        Static RepeatMessageCount As Integer
        Dim i As Integer
        Dim di As DirectoryInfo = Nothing
        Dim sw As StreamWriter = Nothing

        Try
            di = New System.IO.DirectoryInfo(m_logfile)
            If Not di.Parent.Exists Then
                di.Parent.Create()
            End If

            If m_maxsize > 0 Then
                ' File_size returns 0 for a missing file, so a log that does not yet exist is
                ' never archived.
                If File_size(m_logfile) > m_maxsize Then
                    ArchiveFile(m_logfile)
                End If
            End If

            ' Any exception below is swallowed, and that entry is lost; the file is closed.
            If LastMessage.Equals(logentry) Then
                ' A repeat is only counted and the file is not opened. The count is written just
                ' before the next different entry, so A, A, A, B writes A, then "repeated 2
                ' times", then B.
                RepeatMessageCount = RepeatMessageCount + 1
            Else
                sw = File.AppendText(m_logfile)
                If RepeatMessageCount > 0 Then
                    i = RepeatMessageCount
                    RepeatMessageCount = 0
                    sw.WriteLine("Last LogEntry repeated " & i & " times")
                End If
                LastMessage = logentry
                sw.WriteLine(logentry)
                sw.Flush()
                sw.Close()
            End If

        Catch ex As Exception
            ' Closing flushes again and may fail the same way; the file is released all the same.
            Try
                If sw IsNot Nothing Then sw.Close()
            Catch
            End Try
        End Try
    End Sub

    Private Function ArchiveFile(ByVal Path As String) As Boolean
        Try
            Dim fi As New FileInfo(Path)
            LogRotate(fi.Directory.FullName)
            ' Drops the extension, so app.log becomes app and is archived as app.1.log.gz after
            ' the older archives have been shifted up.
            Dim NewPath As String = fi.FullName.Substring(0, fi.FullName.Length - fi.Extension.Length)
            NewPath = NewPath & ".1.log.gz"
            If Compress(Path, NewPath) Then
                ' The live log is deleted only when compression succeeded; the next append
                ' recreates it.
                fi.Delete()
            End If
        Catch ex As Exception

        End Try
    End Function

    Private Sub LogRotate(ByVal DirectoryName As String)
        Dim files() As FileInfo, i As Integer
        Dim di As DirectoryInfo, fi As FileInfo, Filename As String, NewPath As String, OldPath As String


        Try
            di = New DirectoryInfo(DirectoryName)
            fi = New FileInfo(m_logfile)
            files = di.GetFiles(fi.Name)
            ' Exits without rotating when the log file is absent.
            If files.Length = 1 Then
                fi = New FileInfo(files(0).FullName)
                ' Removes four characters, which yields the same base name as ArchiveFile when the
                ' log ends in .log.
                Filename = fi.FullName.Substring(0, fi.FullName.Length - ".log".Length)
            Else
                Exit Sub
            End If
            File.Delete(Filename & "." & m_maxArchiveCount & ".log.gz")
            ' Runs from the top down so each move lands on a freed slot. With a count of 3, .3 is
            ' deleted, .2 moves to .3, then .1 moves to .2, leaving .1 free for the new archive.
            For i = m_maxArchiveCount - 1 To 1 Step -1
                OldPath = Filename & "." & i & ".log.gz"
                NewPath = Filename & "." & (i + 1) & ".log.gz"
                If File.Exists(OldPath) Then File.Move(OldPath, NewPath)
            Next i
        Catch ex As Exception

        End Try
    End Sub

    Private Function Compress(ByVal Filename As String, ByVal OutputName As String) As Boolean
        Dim bFile() As Byte
        Dim fs As System.IO.FileStream = New System.IO.FileStream(Filename, System.IO.FileMode.Open)
        Dim outStream As System.IO.FileStream = Nothing

        ' The whole file is read into memory and compressed in a single write.
        ReDim bFile(CInt(fs.Length) - 1)
        Try
            fs.Read(bFile, 0, bFile.Length)
            fs.Close()

            Dim gz As System.IO.Compression.GZipStream

            outStream = New System.IO.FileStream(OutputName, System.IO.FileMode.Create)
            gz = New System.IO.Compression.GZipStream(outStream, System.IO.Compression.CompressionMode.Compress)
            gz.Write(bFile, 0, bFile.Length)
            gz.Close()

            outStream.Close()
            Return True
        Catch ex As Exception
            Return False
        Finally
            fs.Close()
            If outStream IsNot Nothing Then outStream.Close()
        End Try
    End Function

    Private Function File_size(ByVal path As String) As Integer
        Dim oFile As FileInfo

        oFile = New FileInfo(path)

        If oFile.Exists = True Then
            Return CInt(oFile.Length)
        End If
    End Function

    Private Sub Timer_Elapsed(ByVal stateInfo As Object)
        Dim data As Object

        Try
            SyncLock lockObject
                ' Entries are written in queue order. AddLogMessages blocks while this batch is
                ' written because both methods lock lockObject.
                If logmessages.Count <> 0 Then
                    For Each data In logmessages
                        write_log(CStr(data))
                    Next
                    logmessages.Clear()
                End If
            End SyncLock

        Catch ex As Exception

        End Try
    End Sub

End Class
