' Buffers log text in memory and writes it to one file from a background timer. When the file
' grows past a size limit, it is rotated into numbered gzip archives. Callers use LogMsg or
' LogError, which format an entry and enqueue it under lockObject. Every millisecond Timer_Elapsed
' takes the same lock, passes each queued entry in order to write_log, and clears the queue.
' write_log creates the folder if needed, calls ArchiveFile when the file is too large, suppresses
' consecutive duplicates and appends; ArchiveFile shifts older archives through LogRotate before
' compressing the live file into the ".1" slot.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Public Class cls_logging
    ''' <summary>
    ''' Shared between calling threads and the timer thread; every access goes through lockObject.
    ''' </summary>
    Private logmessages As System.Collections.Queue
    Private lockObject As New Object
    Private m_logfile As String
    ''' <summary>
    ''' Bytes per unit of maxsizeMB in the constructor, so maxsizeMB = 2 gives a limit of 20971520
    ''' bytes.
    ''' </summary>
    Private Const DEFAULT_MAXSIZE = 10485760
    Private Const DEFAULT_MAXARCHIVCOUNT = 999
    Dim m_maxsize As Integer
    Dim m_maxArchiveCount As Integer
    Dim Timer As Threading.Timer

#Region " New "
    Sub New(ByVal logfile As String, ByVal maxsizeMB As Integer)
        Me.New(logfile, maxsizeMB, DEFAULT_MAXARCHIVCOUNT)
    End Sub

    Sub New(ByVal logFile As String, ByVal maxsizeMB As Integer, ByVal maxArchive As Integer)
        Dim timerState As AutoResetEvent
        Dim cb As New TimerCallback(AddressOf Timer_Elapsed)
        timerState = New AutoResetEvent(False)
        Me.m_logfile = logFile
        ' The product must fit in Integer; 0 or a negative value turns off rotation in write_log.
        m_maxsize = maxsizeMB * DEFAULT_MAXSIZE
        m_maxArchiveCount = maxArchive
        logmessages = New System.Collections.Queue
        'Init timer
        Timer = New Threading.Timer(cb, timerState, 1, 1)
    End Sub
#End Region

#Region " Properties "
    Public Property MaxArchiveCount() As Integer
        Get
            Return m_maxArchiveCount
        End Get
        Set(ByVal Value As Integer)
            m_maxArchiveCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the constructor argument, the setter takes a byte count directly, with no
    ''' multiplication.
    ''' </summary>
    Public Property MaxSize() As Integer
        Get
            Return m_maxsize
        End Get
        Set(ByVal Value As Integer)
            m_maxsize = Value
        End Set
    End Property

    Public ReadOnly Property LogFile() As String
        Get
            Return m_logfile
        End Get
    End Property
#End Region

#Region "Log functions"

    Friend Sub LogMsg(ByVal Msg As String)
        Dim LogString As String = String.Empty
        Try
            ' Milliseconds are padded to three digits, so 7 ms becomes ".007", followed by " - "
            ' and the message.
            LogString = Now.ToString & "." & Now.Millisecond.ToString("000") & " - "
            LogString = LogString & Msg
            AddLogMessages(LogString)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Failures while building the entry, including in GetAssemblyTitle, are swallowed and no entry
    ''' is queued.
    ''' </summary>
    Friend Sub LogError(ByVal procex As Exception, ByVal proc As String, Optional ByVal StackTrace As Boolean = False)
        Dim cnt As Integer
        Try
            Dim ex As Exception
            Dim ErrMsg As String = String.Empty
            ex = procex
            'Prepend application, library and version
            ErrMsg = "EvtaNex (c) " & Now.ToString & " " & GetAssemblyTitle() & " " & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductVersion & vbCrLf
            ' Walks the InnerException chain and gives each level a number starting at 1, so an
            ' exception with one inner exception produces blocks prefixed "1:" and "2:".
            Do Until ex Is Nothing
                cnt = cnt + 1
                ErrMsg = ErrMsg & cnt & ": Procedure: " & proc & vbCrLf & Space(1)
                ErrMsg = ErrMsg & cnt & ": Error Description: " & ex.Message & vbCrLf & Space(1)
                ' Replacing each line break re-inserts the level prefix, so multi-line text stays
                ' tagged with its level.
                ErrMsg = ErrMsg & cnt & ": Source: " & Replace(ex.Source, vbCrLf, vbCrLf & cnt & ": ") & vbCrLf & Space(1)
                If StackTrace Then ErrMsg = ErrMsg & cnt & ": Stack Trace: " & Replace(ex.StackTrace, vbCrLf, vbCrLf & cnt & ": ") & vbCrLf & Space(1)
                ErrMsg = ErrMsg & cnt & ": Target Site: " & Replace(Convert.ToString(ex.TargetSite), vbCrLf, vbCrLf & cnt & ": ") & vbCrLf & Space(1)
                ex = ex.InnerException
            Loop
            AddLogMessages(ErrMsg)
        Catch errex As Exception
            'if internal errors occured don't display them
        End Try
    End Sub

#End Region

#Region " add messages to Queue "
    Private Sub AddLogMessages(ByVal msg As String)
        ' Uses the same lock as Timer_Elapsed, so the queue never changes while the timer
        ' enumerates it.
        SyncLock lockObject
            logmessages.Enqueue(msg)
        End SyncLock
    End Sub
#End Region

#Region " writing to file "

    ''' <summary>
    ''' Appends a log entry to the file
    ''' </summary>
    Private Sub write_log(ByVal logentry As String)


        ' Static locals keep their values across calls; they are only touched from Timer_Elapsed
        ' under lockObject, so calls never interleave.
        Static LastLogEntry As String = String.Empty
        Static RepeatCount As Integer


        Dim file As System.IO.DirectoryInfo = Nothing

        Try

            file = New System.IO.DirectoryInfo(m_logfile)

            If Not file.Parent.Exists Then
                file.Parent.Create()
            End If

            ' The size check runs before the duplicate check, so a large file is archived even
            ' when the entry is then skipped.
            If m_maxsize > 0 AndAlso File_size(m_logfile) > m_maxsize Then
                ArchiveFile(m_logfile)
            End If

            ' The sequence A, A, A, B writes A, then "Last LogEntry repeated 2 times", then B; a
            ' trailing run of repeats is reported only once a different entry arrives.
            If LastLogEntry.Equals(logentry) Then
                'No need to log the same entry
                RepeatCount += 1
                Exit Sub
            End If

            Using logAppender As System.IO.StreamWriter = IO.File.AppendText(m_logfile)
                If RepeatCount > 0 Then
                    'Log skipped messages due to repeat
                    Dim count As Integer = RepeatCount
                    RepeatCount = 0
                    logAppender.WriteLine("Last LogEntry repeated " & count & " times")
                End If
                LastLogEntry = logentry
                logAppender.WriteLine(logentry)
                logAppender.Flush()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ArchiveFile archives the logfile if the maximum size has been reached.
    ''' </summary>
    ''' <param name="Path">Contains the filename &amp; path of the logfile to be checked</param>
    ''' <remarks>This function rotates the existing archives and compresses the passed file with GZip.</remarks>
    Private Function ArchiveFile(ByVal Path As String) As Boolean

        Try
            Dim NewFileName As String
            Dim liveLog As New System.IO.FileInfo(Path)

            ' Rotation must run first to free the ".1" slot before the new archive is written
            ' there.
            LogRotate(liveLog.Directory.FullName)

            ' Removes the extension, so "C:\logs\app.log" becomes "C:\logs\app.1.log.gz".
            NewFileName = liveLog.FullName.Substring(0, liveLog.FullName.Length - liveLog.Extension.Length)
            NewFileName &= ".1.log.gz"

            ' The live log is deleted only after successful compression, so after a failure it
            ' stays in place and is retried on the next write.
            If Compress(Path, NewFileName) Then
                liveLog.Delete()
            End If

        Catch ex As Exception

        End Try

    End Function
    Private Sub LogRotate(ByVal DirectoryName As String)

        Dim path As String
        Dim item As String
        Dim target As String
        Dim logFolder As System.IO.DirectoryInfo

        Try
            logFolder = New IO.DirectoryInfo(DirectoryName)
            Dim currentLog As IO.FileInfo = New System.IO.FileInfo(m_logfile)
            ' Looks for the live log by name in the folder; if it is not found, nothing is
            ' rotated.
            Dim items() As IO.FileInfo = logFolder.GetFiles(currentLog.Name)
            If items.Length = 1 Then
                'Get FullPath of File
                currentLog = New IO.FileInfo(items(0).FullName)
                ' Strips four characters, the length of ".log", to get the base for archive names.
                path = currentLog.FullName.Substring(0, currentLog.FullName.Length - ".log".Length)
            Else
                Exit Sub
            End If


            'Remove Oldest file
            System.IO.File.Delete(path & "." & m_maxArchiveCount & ".log.gz")

            'Increase Reservation no of all other archives
            For i As Integer = m_maxArchiveCount - 1 To 1 Step -1
                ' Counting down means each move targets a slot already emptied: with maxArchive 3,
                ' ".3" is deleted, then ".2" moves to ".3" and ".1" to ".2".
                item = path & "." & i & ".log.gz"
                target = path & "." & (i + 1) & ".log.gz"

                If System.IO.File.Exists(item) Then System.IO.File.Move(item, target)
            Next


        Catch ex As Exception
        End Try
    End Sub
    Private Function Compress(ByVal Filename As String, ByVal OutputName As String) As Boolean

        ' Opened before Try, so an error opening the file goes to ArchiveFile's handler instead of
        ' returning False.
        Dim FStream As New System.IO.FileStream(Filename, System.IO.FileMode.Open)
        ' The whole file is read into one buffer sized from its length.
        Dim Data(CInt(FStream.Length) - 1) As Byte

        Try
            FStream.Read(Data, 0, Data.Length)
            FStream.Close()

            Using FSZip As New System.IO.FileStream(OutputName, System.IO.FileMode.Create)
                Dim GZipStream As New System.IO.Compression.GZipStream(FSZip, System.IO.Compression.CompressionMode.Compress)
                GZipStream.Write(Data, 0, Data.Length)
                GZipStream.Close()
            End Using

            Return True

        Catch ex As Exception
            ' Closes the input if reading or compressing failed, so the live log is not left open.
            FStream.Close()
            Return False

        End Try

    End Function

#End Region

#Region " helpers "

    ''' <summary>
    ''' Returns the length of the file. 
    ''' </summary>
    ''' <returns>Integer</returns>
    Private Function File_size(ByVal path As String) As Integer

        Dim myfile As New System.IO.FileInfo(path)

        If myfile.Exists = True Then

            ' A missing file falls through and returns the Integer default 0, so write_log does
            ' not archive.
            Return CInt(myfile.Length)

        End If

    End Function

#End Region

#Region "Timer"

    Private Sub Timer_Elapsed(ByVal stateInfo As Object)
        Try
            SyncLock lockObject
                ' The lock is held during the file writes, so callers of LogMsg and LogError wait
                ' while a batch is flushed.
                If Not logmessages.Count = 0 Then
                    'Dump logmessages to disk
                    For Each msg As String In logmessages
                        write_log(msg)
                    Next

                    logmessages.Clear()
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

#End Region

    Private Function GetAssemblyTitle() As String
        Dim TheAssembly As System.Reflection.Assembly
        Dim TheAttribute As AssemblyTitleAttribute

        TheAssembly = System.Reflection.Assembly.GetExecutingAssembly
        ' Returns Nothing when the assembly has no title attribute, and reading Title then throws
        ' into LogError's handler.
        TheAttribute = CType(Attribute.GetCustomAttribute(TheAssembly, GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
        Return TheAttribute.Title

    End Function
End Class
