Option Strict Off
Option Explicit On 

Imports SAMnetSrv.modCPND_HOT
Imports Fenvora.EvtaNexDB
Imports SAMnetSrv.modLiz45
Imports SAMnetSrv.modLiz51

Module Mod_glob
    '-----------------------------------------------------------------------------------------------------
    ' Definitions
    '-----------------------------------------------------------------------------------------------------
    Public Const logFilename As String = "SAMnetSrv.log"
    Private m_logger As cls_writelog

    Public Enum EnumTapiInitMode
        normal = 1
        prepaid = 2
    End Enum

    Public Enum CALL_STATES
        LINECALLSTATE_initialized = &H0      'Indicates the initial state of the call—it exists but has not yet been offered to the user.
        LINECALLSTATE_IDLE = &H1             'No call exists. This state notifies an application that the call has just been deleted.
        LINECALLSTATE_OFFERING = &H2         'Indicates that an incoming call is offered to the user; that is, the call is ringing.
        LINECALLSTATE_ACCEPTED = &H4         'Indicates that an incoming call that had been in the LINECALLSTATE_OFFERING state has been accepted.
        LINECALLSTATE_DIALTONE = &H8         'Indicates that the call is receiving a dial tone from the switch.
        LINECALLSTATE_DIALING = &H10         'Indicates that destination information is being sent over an outgoing call.
        LINECALLSTATE_RINGBACK = &H20        'Indicates that a ringback is being received at the caller's end of an outgoing call.
        LINECALLSTATE_BUSY = &H40            'Indicates that a busy signal is being received at the caller's end of an outgoing call.
        LINECALLSTATE_SPECIALINFO = &H80     'Indicates that either a call progress tone that is not defined as busy or ringback is detected.
        LINECALLSTATE_CONNECTED = &H100      'Indicates that a call is in a connected state and active on the line.
        LINECALLSTATE_PROCEEDING = &H200     'Indicates that the destination address of an outgoing call has been dialed and the call is proceeding.
        LINECALLSTATE_ONHOLD = &H400         'Indicates that an active call has been put on hold.
        LINECALLSTATE_CONFERENCED = &H800    'Indicates that a call is a member of a multiparty conference. 
        LINECALLSTATE_ONHOLDPENDCONF = &H1000 'Indicates that an active call that was previously in a multiparty conference is now on hold.
        LINECALLSTATE_ONHOLDPENDTRANSFER = &H2000 'Indicates that an active call that is currently on hold is pending to be transfered to a consultation call
        LINECALLSTATE_DISCONNECTED = &H4000  'Indicates that the far party requested that the call be dropped.
        LINECALLSTATE_UNKNOWN = &H8000
    End Enum

    Public DEFAULT_EXTENSION As modCPND_HOT.STRUCT_DEFNST()

    ' Global Parameter
    Public evtanexDB As Fenvora.EvtaNexDB
    Public evtanexAppInfo As Fenvora.EvtaNexAppInfos
    Public dbServer As String
    Public dbName As String
    Public gDBVersion As String = "4.05.00"
    Public InnoVirtual As Boolean
    Public gSiteTableID As Integer
    Public gLogPath As String
    Public gIsDebug As Boolean

    Private InitTapiLockObject As New Object
    Private InitWaveLockObject As New Object
    Public gtliz51 As StructLiz51
    Public gtliz45 As StructLiz45

    '---------------------------------------------------------------------------------------------
    ' Name          : init_wave
    ' Parameters    : pMyWave - the wave object to initialize
    ' Returns       : Nothing
    ' Description   : Initializes a Wave Object in a thread-safe manner
    '---------------------------------------------------------------------------------------------
    Public Sub init_wave(ByRef pMyWave As SAMwaveLib.WaveCtrlClass)
        SyncLock InitWaveLockObject
            Try
                If pMyWave Is Nothing Then
                    pMyWave = New SAMwaveLib.WaveCtrlClass
                    LogMsg(LogCat.LOG_WAVE, "init_tapi done")
                    LogMsg(LogCat.LOG_WAVE, "Setzte LogPfad für Wave auf Applikationspfad")

                End If
            Catch ex As Exception : LogError(ex, "init_wave")
            End Try
        End SyncLock
    End Sub

    '---------------------------------------------------------------------------------------------
    ' Name          : init_tapi
    ' Parameters    : MyTapi - the tapi object to initialize
    ' Returns       : Nothing
    ' Description   : Initializes a Tapi Object in a thread-safe manner
    '---------------------------------------------------------------------------------------------
    Public Sub init_tapi(ByRef MyTapi As SAMtapiLib.TapiCtrlClass, ByVal mode As EnumTapiInitMode, ByVal caller As String)
        SyncLock InitTapiLockObject
            Try
                If MyTapi Is Nothing Then
                    MyTapi = New SAMtapiLib.TapiCtrlClass
                    LogMsg(LogCat.LOG_TAPI, "init_tapi done: " & caller)
                    LogMsg(LogCat.LOG_TAPI, "Setze LogPfad für Tapi auf Applikationspfad")
                    If mode = EnumTapiInitMode.prepaid Then

                    End If

                End If
            Catch ex As Exception : LogError(ex, "Init_Tapi")
            End Try
        End SyncLock
    End Sub

    Friend Sub LogMsg(ByVal cat As LogCat, ByVal Msg As String)
        Try
            'Nachricht ermitteln
            Select Case cat
                Case LogCat.LOG_SERVICE
                    Msg = "Serv - " & Msg
                Case LogCat.LOG_MSG
                    Msg = "Msg  - " & Msg
                Case LogCat.LOG_TAPI
                    Msg = "Tapi - " & Msg
                Case LogCat.LOG_VRS
                    Msg = "Vrs  - " & Msg
                Case LogCat.LOG_WAVE
                    Msg = "Wave - " & Msg
                Case LogCat.LOG_CALL
                    Msg = "Call - " & Msg
                Case LogCat.LOG_CFG
                    Msg = "Conf - " & Msg
                Case LogCat.LOG_CPND
                    Msg = "Cpnd - " & Msg
                Case LogCat.LOG_BKGD
                    Msg = "Bkgd - " & Msg
                Case Else
                    Msg = "???? - " & Msg
            End Select
            Msg = Now.ToString & "." & Now.Millisecond.ToString("000") & " - " & Msg
            m_logger.AddLogMessages(Msg)
            'jetzt mit writelog
        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Schreibt eine Fehlermeldung in das Log
    ''' </summary>
    Friend Sub LogError(ByVal procex As System.Exception, ByVal proc As String, Optional ByVal StackTrace As Boolean = False)
        Dim cntr As Integer
        Dim ex As System.Exception
        Dim errmeldung As String
        Try
            ex = procex

            errmeldung = "EvtaNex (c) " & _
            Now.ToString & " " & _
            evtanexAppInfo.GetTitle & " " & _
            evtanexAppInfo.getVersion(True) & " " & _
            evtanexAppInfo.GetComments & vbCrLf


            Do While Not ex Is Nothing
                cntr = cntr + 1

                errmeldung = errmeldung & cntr & ": Procedure: " & proc & vbCrLf & Space(1)

                errmeldung = errmeldung & cntr & ": Error Description: " & ex.Message & vbCrLf & Space(1)

                errmeldung = errmeldung & cntr & ": Source: " & Replace(ex.Source, vbCrLf, vbCrLf & cntr & ": ") & vbCrLf & Space(1)

                If StackTrace Then
                    errmeldung = errmeldung & cntr & ": Stack Trace: " & _
                                Replace(ex.StackTrace, vbCrLf, vbCrLf & cntr & ": ") & vbCrLf & Space(1)
                End If

                errmeldung = errmeldung & cntr & ": Target Site: " & _
                            Replace(Convert.ToString(ex.TargetSite), vbCrLf, vbCrLf & cntr & ": ") & vbCrLf & Space(1)

                'zum Prozess
                ex = ex.InnerException
            Loop 'iteriert durch die einzelnen innerexceptions

            m_logger.AddLogMessages(errmeldung)

        Catch ex2 As Exception
        Finally
        End Try
    End Sub

    Public Function MakeScramble(ByVal Original As String) As String
        Dim Temp As String
        Dim i As Integer
        Dim j As Integer
        Dim u As Integer
        Dim Verarbeitung As String = ""

        If Len(Original) > 255 Then
            Original = Left(Original, 255)
        End If
        u = 100
        For j = 1 To Len(Original)
            Temp = Asc(Mid$(Original, j, 1)) + u
            Temp = Temp Mod 256
            i = j + u
            i = i Mod 32
            i = i + 224
            Verarbeitung = Verarbeitung & Chr(Temp Xor i)
        Next j
        MakeScramble = Verarbeitung
    End Function
    ' Passwort erzeugen rückwärts
    Public Function MakeScrambleUnDo(ByVal Scramble As String) As String
        Dim Temp As String
        Dim i As Integer
        Dim j As Integer
        Dim u As Integer
        Dim Verarbeitung As String = ""

        If Len(Scramble) > 255 Then
            Scramble = Left(Scramble, 255)
        End If
        u = 100
        For j = 1 To Len(Scramble)
            i = j + u
            i = i Mod 32
            i = i + 256 - 32

            Temp = Asc(Mid$(Scramble, j, 1))
            Temp = CLng(Temp) Xor i
            Temp = CLng(Temp) - u
            Temp = Temp Mod 256
            Do While Not Temp > 0
                Temp = Temp + 256
            Loop

            Verarbeitung = Verarbeitung & Chr(CInt(Temp))
        Next j
        MakeScrambleUnDo = Verarbeitung
    End Function

    Public Sub initLogger(ByVal path As String, ByVal maxSize As Integer, ByVal maxRotation As Integer)
        m_logger = New cls_writelog(path, maxSize, maxRotation)
    End Sub
    Public Sub initLogger(ByVal path As String, ByVal maxSize As Integer)
        initLogger(path, maxSize, 20)
    End Sub
    Public Sub initLogger(ByVal path As String)
        initLogger(path, 1024 * 100000)
    End Sub
    '------------------------------------------------------------------------------------------------------------
    ' Name      : get_DBversion
    ' Purpose   : Reads the current database version into gDBVersion
    '------------------------------------------------------------------------------------------------------------
    Public Sub get_DBVersion()
        Try
            Dim reader As SqlClient.SqlDataReader = evtanexDB.ExecuteReader("SELECT vernum from ver order by vernum desc", CommandType.Text)
            reader.Read()
            gDBVersion = evtanexDB.GetColumnVal(reader, "vernum", "1.00.00")
        Catch ex As System.Exception
            LogError(ex, "get_DBversion", True)
        Finally
            evtanexDB.CloseReader()
        End Try
    End Sub

    '------------------------------------------------------------------------------------------------------------
    '
    ' Name      : queryRegistryValue
    ' Arguments : keyName     - The regkey name as it appears in the registry from the hkeylocalmachine root
    ' Variables : valueName   - the value of the key to be read. If it's % then the default data value is returned
    '             defaultValue - The default value to return, if no value is found
    ' Return    : the value at the key/valuename pair
    ' Purpose   : Looks up the value of a key in the registry
    '------------------------------------------------------------------------------------------------------------
    Public Function queryRegistryValue(ByVal keyName As String, ByVal valueName As String, ByRef defaultValue As Object) As Object
        Dim regVal As Object = Nothing
        Try
            regVal = Microsoft.Win32.Registry.GetValue(keyName, valueName, Nothing)
            If regVal Is Nothing Then
                regVal = defaultValue
                Microsoft.Win32.Registry.SetValue(keyName, valueName, defaultValue)
            End If

        Catch ex As System.Exception
            regVal = defaultValue
            LogError(ex, "QueryRegistryValue", True)
        End Try
        Return regVal
    End Function
    '------------------------------------------------------------------------------------------------------------
    '
    ' Name      : RegisterService
    ' Arguments : DoRegsiter -    If TRUE then we Register.  If false, then we UnRegister
    '
    ' Purpose   : This procedure installs (or uninstalls) the NT Service by running InstallUtil.
    '
    '------------------------------------------------------------------------------------------------------------
    Public Sub RegisterService(ByVal doRegister As Boolean)
        Try
            Dim NetPath As String = String.Empty
            Dim params As String = String.Empty
            Dim RegKey As Microsoft.Win32.RegistryKey

            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\.NETFramework")
            NetPath = RegKey.GetValue("InstallRoot", String.Empty)
            RegKey.Close()
            If NetPath = String.Empty Then
                'NO NET !
                NetPath = "C:\WINDOWS\Microsoft.NET\Framework\v4.0.30319"
            Else
                NetPath = NetPath & "v4.0.30319"
            End If

            If Not doRegister Then
                params = "-u "
            End If
            params = params & ControlChars.Quote & CheckSlash(evtanexAppInfo.GetPath) & "SAMnetSrv.exe" & ControlChars.Quote
            Dim installUtilInfo As New ProcessStartInfo(CheckSlash(NetPath) & "InstallUtil.exe")
            installUtilInfo.Arguments = params
            installUtilInfo.WindowStyle = ProcessWindowStyle.Hidden
            Process.Start(installUtilInfo)
        Catch ex As System.Exception
            LogError(ex, "RegisterService", True)
            ' Main exits next: this gives the logger's timer the time to write the error.
            System.Threading.Thread.Sleep(200)
        End Try
    End Sub
    Public Function CheckSlash(ByVal path As String) As String
        If path Is Nothing Then
            Return String.Empty
        ElseIf path = "" Then
            Return String.Empty
        End If
        Return path & IIf(Right$(path, 1) = "\", "", "\")
    End Function

    Public Function StateToString(ByVal callstate As Integer) As String
        Dim result As String
        Try
            Dim state As Mod_glob.CALL_STATES
            state = callstate
            result = state.ToString
        Catch ex As Exception
            result = callstate.ToString
        End Try
        Return result
    End Function
End Module
