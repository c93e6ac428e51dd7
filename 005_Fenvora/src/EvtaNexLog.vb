' Queues log entries in memory and writes them to text files from a background timer. LogError and
' LogMsg wrap an exception or a message in a CLogError or CLogMessage item and enqueue it under
' m_LogQueue_Lock. Every 100 ms the timer's Elapsed handler writes the queued items and empties
' the queue under the same lock. Each item formats its text once on demand, optionally with a
' header built from the shared product info. CLogItem.MakeLogEntry then appends that text to the
' file, creating the folder and rolling the file over to an "_arch" copy once it passes a size
' limit.
#Region "Imports..."

Imports System.Text
Imports System.IO

#End Region

Public Class EvtaNexLog
    ''' <summary>
    ''' Pending CLogItem objects in call order; callers enqueue on their own threads while the timer
    ''' drains it on a thread-pool thread, so it is touched only while holding m_LogQueue_Lock.
    ''' </summary>
    Private m_LogQueue As Queue
    ''' <summary>
    ''' Guards m_LogQueue and is also held by Delete while it removes the file, so the timer cannot
    ''' append to the log at the same moment.
    ''' </summary>
    Dim m_LogQueue_Lock As New Object
    Private WithEvents m_LogfileTimer As Timers.Timer

    Private Structure struct_APPINFO
        Public ProductName As String
        Public ProductVersion As String
        Public ProductComments As String
    End Structure

    ''' <summary>
    ''' Passed to each CLogMessage so debug-only messages can be matched to a registered section;
    ''' while it is Nothing, debug-only messages are written without the DEBUG-INFO prefix.
    ''' </summary>
    Private gcolDebugSections As CLogMessage.CColDebugSections
    ''' <summary>
    ''' Handed to WriteLogItem by the timer; while it is empty, each item writes to its own file
    ''' name and path.
    ''' </summary>
    Private gszLogFile As String = ""

    ''' <summary>
    ''' Shared by every EvtaNexLog instance, so the most recently constructed logger decides the
    ''' product text in all headers.
    ''' </summary>
    Private Shared m_APPINFO As struct_APPINFO

    ''' <summary>
    ''' Defaults that the constructor and the LogFile/LogPath properties overwrite; each item copies
    ''' the current values when it is created, so changing them later does not move entries already
    ''' queued.
    ''' </summary>
    Dim m_LOGFILENAME As String = "SAMmsg.txt"
    Dim m_LOGFILEPATH As String = "%windir%\system32\evtanex\"

    ' define shorter literals for some Language constants:
    Private Shared Leer As String = Space(1)

    Public Sub New(ByVal LogName As String, _
                    ByVal LogPath As String, _
                    ByVal ProductName As String, _
                    ByVal ProductVersion As String, _
                    ByVal ProductComment As String)
        '  read parameters into Global Module Variables:
        m_LOGFILENAME = LogName
        m_LOGFILEPATH = LogPath
        m_APPINFO.ProductName = ProductName
        m_APPINFO.ProductVersion = ProductVersion
        m_APPINFO.ProductComments = ProductComment


        m_LogQueue = New Queue
        '  initialize & start the fire timer
        m_LogfileTimer = New Timers.Timer(100)
        m_LogfileTimer.Start()
    End Sub

    Friend Property LogFile() As String
        Get
            Return m_LOGFILENAME
        End Get

        Set(ByVal value As String)
            m_LOGFILENAME = value
        End Set

    End Property

    Friend Property LogPath() As String
        Get
            Return m_LOGFILEPATH
        End Get

        Set(ByVal value As String)
            m_LOGFILEPATH = value
        End Set

    End Property

    ''' <summary>
    ''' Builds a CLogError from the current file settings and enqueues it; nothing is written until
    ''' the next timer tick, and a failure here is swallowed so it does not reach the caller.
    ''' </summary>
    Public Sub LogError(ByVal objErr As Exception, ByVal strSubName As String, ByVal WriteHeader As Boolean, Optional ByVal lErrorID As Integer = 0, Optional ByVal strAddInfo As String = "")
        Dim objEntry As CLogError

        Try
            Try

                objEntry = New CLogError(objErr, m_LOGFILENAME, m_LOGFILEPATH, WriteHeader, strSubName, lErrorID, strAddInfo)
                If objEntry Is Nothing Then
                    Exit Sub
                End If
                SyncLock m_LogQueue_Lock
                    m_LogQueue.Enqueue(objEntry)
                End SyncLock
            Catch ex As Exception

            End Try
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Enqueues a CLogMessage carrying the section, the debug-only flag and the current
    ''' gcolDebugSections; whether a debug-only message gets its prefix and its own file is decided
    ''' later, when the timer formats it.
    ''' </summary>
    Public Sub LogMsg(ByVal strLogMsg As String, _
                      ByVal WriteHeader As Boolean, _
                      Optional ByVal eLogSection As CLogMessage.EnumLogSection = CLogMessage.EnumLogSection.eDefault, _
                      Optional ByVal bDebugModeOnly As Boolean = False)

        Dim objEntry As CLogMessage

        Try
            ' Insert an entry
            objEntry = New CLogMessage(strLogMsg, m_LOGFILENAME, m_LOGFILEPATH, WriteHeader, eLogSection, bDebugModeOnly, gcolDebugSections)
            If objEntry Is Nothing Then
                Exit Sub
            End If
            SyncLock m_LogQueue_Lock
                m_LogQueue.Enqueue(objEntry)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes the current log file if it exists, then queues a note about the deletion, so the
    ''' next tick recreates the file with the pending entries and that note. A missing file still
    ''' returns True; False comes only from an exception.
    ''' </summary>
    Public Function Delete(ByVal PrintHeader As Boolean) As Boolean
        Try
            ' As in MakeLogEntry, an empty path leaves the name relative to the current directory.
            Dim l_strFileName As String = CStr(IIf(m_LOGFILEPATH = "", m_LOGFILENAME, m_LOGFILEPATH & "\" & m_LOGFILENAME))
            Dim l_objFileInfo As FileInfo = New FileInfo(l_strFileName)
            If l_objFileInfo.Exists Then
                SyncLock m_LogQueue_Lock
                    l_objFileInfo.Delete()
                End SyncLock
                LogMsg("Logfile gelöscht...", PrintHeader, CLogMessage.EnumLogSection.eDefault)
            End If
            Return True
        Catch expError As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drains the whole queue in order under the lock, so entries logged during a write wait for
    ''' the following tick. Items are formatted here, so the header timestamp shows when an item was
    ''' written, not when it was logged. WriteLogItem returns False instead of throwing, so one
    ''' failing item does not stop the rest, and the queue is cleared either way, so failed entries
    ''' are not retried.
    ''' </summary>
    Private Sub m_LogfileTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_LogfileTimer.Elapsed
        'write all log items in the queue to the log file
        Dim objLogItem As CLogItem
        SyncLock m_LogQueue_Lock
            For Each objLogItem In m_LogQueue
                objLogItem.WriteLogItem(gszLogFile)
            Next
            m_LogQueue.Clear()
        End SyncLock
    End Sub

    ' Log Error Object: to log any non fatal error
    Public Class CLogError
        Inherits CLogItem

        Private m_lErrorID As Long
        ''' <summary>
        ''' Kept as Object and cast back to Exception in FormatLogMessage.
        ''' </summary>
        Private m_objException As Object
        Private m_strAddInfo As String
        Private m_strSubName As String

        ''' <summary>
        ''' Copies the target file, path and header flag into the base fields; the text itself is
        ''' built later by FormatLogMessage.
        ''' </summary>
        Public Sub New(ByVal pobjException As Exception, ByVal LogFileName As String, ByVal LogfilePath As String, _
                       ByVal WriteHeader As Boolean, _
                       Optional ByVal strSubName As String = "", _
                       Optional ByVal lErrorID As Long = 0, _
                       Optional ByVal strAddInfo As String = "")
            strLogFile = LogFileName
            strLogFilePath = LogfilePath
            Me.writeHeader = WriteHeader
            m_objException = pobjException
            m_strSubName = strSubName
            m_lErrorID = lErrorID
            m_strAddInfo = strAddInfo
        End Sub


        ' Format the Error Message:
        Protected Overrides Function FormatLogMessage() As String
            Dim strLogMessageWithoutHeader As String = ""
            Dim strIntro As String = ""
            Dim lCounter As Integer
            Try
                ' print the exception and all its inner exceptions
                Dim ex As Exception = CType(m_objException, Exception)
                ' Numbers each level of the exception chain, outermost as 1. Replacing vbCrLf in
                ' the source, stack trace and target site repeats the level prefix on every
                ' continuation line, e.g. a two-frame stack trace of an inner exception gives two
                ' lines that both start with "2: ".
                Do While ex IsNot Nothing
                    lCounter = lCounter + 1
                    strLogMessageWithoutHeader = strLogMessageWithoutHeader & lCounter & ": Error Description: " & ex.Message & vbCrLf
                    strLogMessageWithoutHeader = strLogMessageWithoutHeader & lCounter & ": Source: " & Replace(ex.Source, vbCrLf, vbCrLf & lCounter & ": ") & vbCrLf
                    strLogMessageWithoutHeader = strLogMessageWithoutHeader & lCounter & ": Stack Trace: " & Replace(ex.StackTrace, vbCrLf, vbCrLf & lCounter & ": ") & vbCrLf
                    strLogMessageWithoutHeader = strLogMessageWithoutHeader & lCounter & ": Target Site: " & Replace(Convert.ToString(ex.TargetSite), vbCrLf, vbCrLf & lCounter & ": ") & vbCrLf
                    ex = ex.InnerException
                Loop

                '  Subname
                If Trim(m_strSubName) <> "" Then
                    ' Changes the field itself, which happens once per item when reached through
                    ' the cached LogMessageFormated; the subname appears in the output only when
                    ' writeHeader is True.
                    m_strSubName = "[" & m_strSubName & "]"
                End If

                '  Additional Info
                If Trim(m_strAddInfo) <> "" Then
                    m_strAddInfo = "Additional Information:" & Leer & m_strAddInfo
                End If

                ' if ErrorID = 0, then write only the custom message
                If m_lErrorID = 0 Then
                    ' The additional information is appended only when the error ID is 0; with any
                    ' other ID it is dropped, e.g. ID 5 with info "x" writes only the exception
                    ' lines. The ID itself is never written.
                    strLogMessageWithoutHeader = strLogMessageWithoutHeader & Leer & m_strAddInfo
                End If

                ' With a header, the text becomes the intro, the bracketed subname and a line
                ' break, followed by the exception lines.
                If writeHeader Then
                    'Logheader
                    strIntro = GetLogIntro() & Leer & m_strSubName
                    'Header + Raw message
                    strLogMessageWithoutHeader = strIntro & vbCrLf & strLogMessageWithoutHeader
                End If

            Catch ex As Exception

            End Try
            ' If formatting throws partway, the lines built so far are returned.
            Return strLogMessageWithoutHeader
        End Function

    End Class

    ''' <summary>
    ''' Plain text entry; its section and debug-only flag decide in CheckDebug whether it gets a
    ''' debug prefix and a separate file.
    ''' </summary>
    Public Class CLogMessage
        Inherits CLogItem
        Private m_bDebugModeOnly As Boolean
        Private m_colDebugSections As CColDebugSections  'Collection der "angeknipsten" DebugModules
        Private m_eLogSection As EnumLogSection

        ''' <summary>
        ''' Matched against CDebugSection entries; the member name becomes part of the debug prefix
        ''' and of the default debug file name.
        ''' </summary>
        Public Enum EnumLogSection
            eDefault = 0
            eCCMIPService = 1
        End Enum

        Public Sub New(ByVal strLogMsg As String, _
                       ByVal LogFileName As String, _
                       ByVal LogfilePath As String, _
                       ByVal WriteHeader As Boolean, _
                       Optional ByVal eLogSection As EnumLogSection = CLogMessage.EnumLogSection.eDefault, _
                       Optional ByVal bDebugModeOnly As Boolean = False, _
                       Optional ByVal colDebugSections As CColDebugSections = Nothing)
            strLogFile = LogFileName
            strLogFilePath = LogfilePath
            Me.writeHeader = WriteHeader
            strLogMessageRaw = strLogMsg
            m_eLogSection = eLogSection
            m_bDebugModeOnly = bDebugModeOnly
            m_colDebugSections = colDebugSections
        End Sub

        ' check wether this message has to be written to the LogFile
        Private Function CheckDebug(ByVal strLogMsg As String, _
                                    Optional ByVal eLogSection As EnumLogSection = CLogMessage.EnumLogSection.eDefault) As String
            Dim strReturn As String = String.Empty
            Dim objDebugSection As CDebugSection
            Dim strLogSection As String = String.Empty
            Dim strLogSectionName As String = String.Empty
            Try

                ' Normal messages pass through without a prefix. Debug-only messages get a
                ' "DEBUG-INFO (<section>): " prefix only when their section is registered, and
                ' then go to that section's file, or to "evtanex_debug_<section>.log" under the
                ' item's path. Unregistered debug-only messages are written unchanged.
                If Not m_bDebugModeOnly Then
                    ' Both branches yield an empty prefix, so the section has no effect on normal
                    ' messages.
                    Select Case eLogSection
                        Case CLogMessage.EnumLogSection.eDefault
                            strLogSection = ""
                        Case Else
                            strLogSection = ""
                    End Select
                    strReturn = strLogSection & strLogMsg
                ElseIf m_bDebugModeOnly And Not (m_colDebugSections Is Nothing) Then
                    ' Only the first section with a matching value is used, and later duplicates
                    ' are ignored. Example: eCCMIPService registered with an empty file name gives
                    ' the prefix "DEBUG-INFO (eCCMIPService): " and changes the item's strLogFile
                    ' field to "evtanex_debug_eCCMIPService.log".
                    For Each objDebugSection In m_colDebugSections
                        If eLogSection = objDebugSection.m_eLogSection Then
                            strLogSectionName = System.Enum.GetName(GetType(CLogMessage.EnumLogSection), objDebugSection.m_eLogSection)
                            strLogSection = "DEBUG-INFO" & Leer & "(" & strLogSectionName & "):" & Leer
                            strLogFile = CStr(IIf(objDebugSection.m_strLogfile <> "", objDebugSection.m_strLogfile, "evtanex_debug_" & strLogSectionName & ".log"))
                            Exit For
                        End If
                    Next
                    strReturn = strLogSection & strLogMsg
                Else
                    strReturn = strLogMsg
                End If
            Catch ex As Exception

            End Try
            ' Returns an empty string if anything above throws.
            Return strReturn
        End Function

        ' Format the Log Message:
        Protected Overrides Function FormatLogMessage() As String
            Dim strLogMsgWithoutHeader As String = ""
            Dim strIntro As String = ""

            ' Check-Debug-Meldungen
            strLogMsgWithoutHeader = CheckDebug(strLogMessageRaw, m_eLogSection)

            ' add header (max one per FileName)
            If Not strLogMsgWithoutHeader = "" Then
                ' An empty result, from an empty message or a failure in CheckDebug, gets no
                ' header and stays empty, so LogToFile writes nothing for it.
                If writeHeader Then
                    'Logheader
                    strIntro = GetLogIntro()
                    'Header + Raw message
                    strLogMsgWithoutHeader = strIntro & vbCrLf & strLogMsgWithoutHeader
                End If
            End If
            Return strLogMsgWithoutHeader
        End Function

        ''' <summary>
        ''' Typed list of CDebugSection built on CollectionBase; from outside, entries are added
        ''' only through AddNew. Duplicate sections are kept in order, and CheckDebug uses the
        ''' first.
        ''' </summary>
        Public Class CColDebugSections
            Inherits CollectionBase
            Private Sub Add(ByVal obj As CDebugSection)
                InnerList.Add(obj)
            End Sub
            ' Add a new Debug-Section for the CheckDebug-Function
            Public Sub AddNew(ByVal eLogSection As EnumLogSection, ByVal strLogfile As String)
                InnerList.Add(New CDebugSection(eLogSection, strLogfile))
            End Sub
            ''' <summary>
            ''' Casts the stored element back; an index outside 0 to Count - 1 throws from the
            ''' underlying list.
            ''' </summary>
            Default Public Property Item(ByVal index As Integer) As CDebugSection
                Get
                    Return CType(InnerList(index), CDebugSection)
                End Get
                Set(ByVal Value As CDebugSection)
                    InnerList(index) = Value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Pairs a section with an optional file name; an empty name makes CheckDebug fall back to
        ''' the default debug file name.
        ''' </summary>
        Public Class CDebugSection
            Private pm_eLogSection As EnumLogSection
            Private pm_strLogfile As String

            Sub New(ByVal eLogSection As EnumLogSection, ByVal strLogfile As String)
                m_eLogSection = eLogSection
                m_strLogfile = strLogfile
            End Sub
            Property m_eLogSection() As EnumLogSection
                Get
                    Return pm_eLogSection
                End Get
                Set(ByVal Value As EnumLogSection)
                    pm_eLogSection = Value
                End Set
            End Property

            Property m_strLogfile() As String
                Get
                    Return pm_strLogfile
                End Get
                Set(ByVal Value As String)
                    pm_strLogfile = Value
                End Set
            End Property
        End Class
    End Class

    ''' <summary>
    ''' Base for queued entries: subclasses supply FormatLogMessage, and this class caches the
    ''' formatted text, builds the header and appends it to the file.
    ''' </summary>
    Public MustInherit Class CLogItem
        Protected eEventLogEntryType As System.Diagnostics.EventLogEntryType
        Protected strEventLogSource As String
        Protected strLogFile As String
        Protected writeHeader As Boolean
        Protected strLogFilePath As String
        ''' <summary>
        ''' Nothing until LogMessageFormated first runs; after that it holds the final text.
        ''' </summary>
        Protected strLogMessageFormated As String
        Protected strLogMessageRaw As String

        Protected MustOverride Function FormatLogMessage() As String

        Public Sub New()

        End Sub


        ''' <summary>
        ''' Joins a fixed label, the local date and time from DateString and TimeString, and the
        ''' shared product name, version and comments, separated by single spaces; an exception
        ''' yields an empty intro instead of failing the entry.
        ''' </summary>
        Protected Function GetLogIntro() As String
            Try
                Dim strMessage As StringBuilder = New StringBuilder()
                With strMessage
                    .Append("EvtaNex (c)" & Space(1))
                    .Append(DateString & Space(1) & TimeString & Space(1))
                    .Append(m_APPINFO.ProductName & Space(1))
                    .Append(m_APPINFO.ProductVersion & Space(1))
                    .Append(m_APPINFO.ProductComments)
                    Return .ToString
                End With
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function
        ''' <summary>
        ''' An empty message returns False without touching the file; otherwise the result is
        ''' MakeLogEntry's.
        ''' </summary>
        Public Function LogToFile(ByVal strLogMsg As String, ByVal FileName As String, ByVal FilePath As String) As Boolean
            Dim bRet As Boolean = False
            Try
                If strLogMsg <> "" Then
                    bRet = MakeLogEntry(strLogMsg, FileName, FilePath)
                End If
                LogToFile = bRet
            Catch ex As Exception
                LogToFile = False
            End Try
        End Function


        ''' <summary>
        ''' Shared, so it depends only on its arguments. An empty path leaves the name relative to
        ''' the current directory; a Nothing path throws at .Length inside the Try and yields False.
        ''' </summary>
        Public Shared Function MakeLogEntry(ByVal LogMsg As String, ByVal LogFileName As String, ByVal LogFilePath As String) As Boolean
            Dim bRet As Boolean = False
            Try
                ' FilePath übergeben?
                If LogFilePath.Length > 0 Then
                    ' DirectoryInfo.Create also creates any missing parent folders.
                    Dim newDirectoryInfo As DirectoryInfo = New DirectoryInfo(LogFilePath)
                    If Not newDirectoryInfo.Exists Then
                        ' Create directory
                        newDirectoryInfo.Create()
                    End If
                End If
                Dim strLogFileName As String
                If LogFilePath.Length = 0 Then
                    strLogFileName = LogFileName
                Else
                    strLogFileName = LogFilePath & "\" & LogFileName
                End If
                If Not File.Exists(strLogFileName) Then
                    'Create a file to write to.
                    Dim sw As StreamWriter = File.CreateText(strLogFileName)
                    sw.Close()
                Else
                    Dim fileExist As FileInfo = New FileInfo(strLogFileName)
                    ' Rotation is checked before writing: above 10,240,000 bytes the file is
                    ' copied to its name plus "_arch", replacing any earlier archive, then
                    ' emptied, so one archive is kept and the live file can exceed the limit by
                    ' the entry being written. Example: a 10,240,001-byte "app.log" becomes
                    ' "app.log_arch", and a new empty "app.log" receives this entry.
                    If fileExist.Length > 10240000 Then
                        fileExist.CopyTo(strLogFileName & "_arch", True)
                        fileExist.Delete()
                        fileExist.Create().Close()
                    End If
                End If

                Dim objFile As New FileInfo(strLogFileName)
                ' Log appending
                Using fs As StreamWriter = objFile.AppendText
                    fs.Write(LogMsg)
                    fs.WriteLine()
                    fs.Close()
                End Using
                Return True
            Catch ex As Exception
                Return False
            Finally
            End Try
        End Function


        ''' <summary>
        ''' A caller-supplied name is used with an empty path, so it resolves against the current
        ''' directory unless it is absolute. Only when no name is given do the item's own name and
        ''' path apply, and if the item's name is also empty, "SAMmsg.txt" is used under that path.
        ''' </summary>
        Public Function WriteLogItem(Optional ByVal strLogFile As String = "") As Boolean
            Dim strLogFilePath As String = ""
            ' write to log file
            Try
                ' Formatting comes first: a registered debug section sets the item's file there.
                Dim strMessage As String = LogMessageFormated
                If strLogFile.Length = 0 Then
                    strLogFile = Me.strLogFile
                    strLogFilePath = Me.strLogFilePath
                End If
                If strLogFile.Length = 0 Then
                    strLogFile = "SAMmsg.txt"
                End If
                Return LogToFile(strMessage, strLogFile, strLogFilePath)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Formats once and caches, so later reads return the same text and timestamp; because the
        ''' check is against Nothing, an empty result is cached as well.
        ''' </summary>
        Public ReadOnly Property LogMessageFormated() As String
            Get
                If strLogMessageFormated Is Nothing Then
                    strLogMessageFormated = FormatLogMessage()
                End If
                Return strLogMessageFormated
            End Get
        End Property


        ''' <summary>
        ''' Uses the Visual Basic file-number functions: Append adds to the file, Output replaces
        ''' its contents, LockWrite blocks other writers while it is open, and PrintLine ends the
        ''' text with a line break. On an exception the function returns the default False.
        ''' </summary>
        Private Shared Function WriteToFile(ByVal szString As String, ByVal szFile As String, Optional ByVal bAppend As Boolean = True) As Boolean
            Dim iFNr As Integer
            Try
                iFNr = FreeFile()
                If bAppend Then
                    FileOpen(iFNr, szFile, OpenMode.Append, , OpenShare.LockWrite)
                Else
                    FileOpen(iFNr, szFile, OpenMode.Output, , OpenShare.LockWrite)
                End If
                PrintLine(iFNr, szString)
                FileClose(iFNr)
                Return True
            Catch ex As Exception
            End Try
        End Function

    End Class


End Class
