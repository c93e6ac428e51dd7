' Runs as a Windows service that reads logging settings from the registry before doing anything
' else. Started with a switch, it registers or unregisters itself and exits; otherwise it runs. On
' start it connects to the database, checks the licence and creates one Cisco SOAP client and one
' Innovaphone SOAP client. A one-second timer then drives periodic jobs, and each job is gated by
' its own timestamp. Each client is used only inside its own lock. Events from the clients are
' answered by writing to the database.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Reflection

Imports System.Data.SqlClient

Imports Innovaphone_SOAP
Imports CiscoSOAP


Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Passed to checkCheckinOut_Pending on every checkin/checkout round.
    ''' </summary>
    Dim CheckinOutTimeout As Long = 300
    Dim WithEvents BackgroundTimer As System.Timers.Timer
    Dim TimerStopped As Boolean
    Private Timer_LockObject As Object = New Object

    Dim WithEvents INNO_SOAP As clsInnovaphone
    Dim WithEvents CCM_SOAP As cls_main
    ''' <summary>
    ''' Each client's calls are made only while holding its own lock object, so calls on the same
    ''' client never overlap.
    ''' </summary>
    Private CCMSOAP_LockObject As Object = New Object
    Private INNOSOAP_LockObject As Object = New Object

    Private components As System.ComponentModel.IContainer


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub


    <MTAThread()> _
    Shared Sub Main(ByVal args() As String)
        ' When the values are missing, the defaults are 50 and 30.
        Dim logSize As Integer = queryRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\Logging", "_MaxFileSize", 50)
        Dim logRot As Integer = queryRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\Logging", "_MaxRotations", 30)
        gLogPath = queryRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\Logging", "_LogPathOverride", "")
        ' Any non-zero value turns debug logging on; Val gives 0 for text that is not numeric.
        gIsDebug = IIf(Val(queryRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\Logging", "DebugLogging", 0)) <> 0, True, False)

        ' A stored size of zero or less becomes 100 and is written back, which differs from the
        ' default of 50 used when the value is missing.
        If logSize <= 0 Then logSize = 100 : Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\Logging", "_MaxFileSize", logSize)
        ' One rotation or fewer is not accepted; the value is reset to 30 and stored.
        If logRot <= 1 Then logRot = 30 : Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\Logging", "_MaxRotations", logRot)
        If gLogPath.Length = 0 Then gLogPath = System.AppDomain.CurrentDomain.BaseDirectory & "\trace\"

        ' The logger is set up before the switches are checked, so registration and unregistration
        ' can log too.
        evtanexAppInfo = New Fenvora.EvtaNexAppInfos(Assembly.GetExecutingAssembly())
        initLogger(gLogPath & logFilename, logSize, logRot)

        ' Only "/service" and "/unregserver" are recognised; any other argument falls through and
        ' the service runs.
        If args.Length > 0 Then
            If args(0) = "/service" Then
                RegisterService(True)
                Exit Sub
            ElseIf args(0) = "/unregserver" Then
                RegisterService(False)
                Exit Sub
            End If
        End If

        Dim ServicesToRun As System.ServiceProcess.ServiceBase()
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service"
    End Sub
    ''' <summary>
    ''' Order matters here. The database comes first because licence data is read from it, and the
    ''' licence check comes before the SOAP objects and the timer, so a failed check stops the
    ''' service before any sync starts.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            '** Start Logging
            LogMsg(LogCat.LOG_SERVICE, "" & vbCrLf & vbCrLf & "------------------------------------------------------------------" & vbCrLf & "Starting " & evtanexAppInfo.GetTitle() & " " & evtanexAppInfo.getVersion(True) & IIf(gIsDebug = True, " Debug-Logging active", "") & vbCrLf & "------------------------------------------------------------------" & vbCrLf)

            ' These defaults are used when the registry values are absent; InnoVirtual later gates
            ' the extra Innovaphone checkin jobs.
            dbServer = queryRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\", "dbServer", "(local)")
            dbName = queryRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\", "dbName", "evtanex_billing")
            InnoVirtual = Val(queryRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\", "InnoVirtual", 0)) <> 0

            LogMsg(LogCat.LOG_SERVICE, "Connecting to database: " & dbServer & " - " & dbName)

            evtanexDB = New Fenvora.EvtaNexDB(dbServer, dbName)

            ' Stopping here leaves BackgroundTimer as Nothing, which OnStop allows for.
            If evtanexDB.GetSqlConnection Is Nothing Then
                LogError(evtanexDB.GetLastError, "OnStart - GetSQLConnection", True)
                Me.Stop() : Exit Sub
            End If

            '** DB and LIZENCE
            gSiteTableID = Val(evtanexDB.ReadCfg("System", "SiteTableId", String.Empty, -1, -1))
            get_DBVersion()
            ' Only the first case whose bound the version exceeds is taken, and a version not
            ' above "4.05" loads no licence data here.
            Select Case gDBVersion
                Case Is > "5.01"
                    gtliz51 = LoadLizInfo51() : LizTest51(gtliz51)
                Case Is > "4.05"
                    gtliz45 = LoadLizInfo45() : LizTest45(gtliz45)
            End Select
            '** Lizenzcheck
            If CheckVersionLizOK() = False Then Me.Stop() : Exit Sub

            DEFAULT_EXTENSION = modCPND_HOT.getDEfaultNST_settings()

            LogMsg(LogCat.LOG_CPND, "Starting CCM_SOAP")
            CCM_SOAP = New cls_main(dbServer, dbName, gSiteTableID, gIsDebug, gLogPath, 30)
            LogMsg(LogCat.LOG_CPND, "Starting INNOVAPHONE_SOAP")
            INNO_SOAP = New clsInnovaphone(dbServer, dbName, gSiteTableID, gIsDebug, gLogPath, False)

            LogMsg(LogCat.LOG_BKGD, "Starting Background-Timer")
            ' A 1000 ms interval; each tick stops the timer at its start and restarts it at its
            ' end, so ticks never overlap.
            BackgroundTimer = New System.Timers.Timer(1000)
            TimerStopped = False
            BackgroundTimer.Start()

        Catch ex As Exception
            LogError(ex, "Service.OnStart", True)
            Me.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Can run while a tick is in progress; the lock makes the tick's restart check see
    ''' TimerStopped.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' The timer is Nothing when OnStart returned before creating it. TimerStopped keeps a
        ' tick that is running now from starting it again.
        SyncLock Timer_LockObject
            TimerStopped = True
            If BackgroundTimer IsNot Nothing Then BackgroundTimer.Stop()
        End SyncLock
        LogMsg(LogCat.LOG_SERVICE, "" & vbCrLf & vbCrLf & "------------------------------------------------------------------" & vbCrLf & "Stopping " & evtanexAppInfo.GetTitle() & " " & evtanexAppInfo.getVersion(True) & vbCrLf & "------------------------------------------------------------------" & vbCrLf)
        System.Threading.Thread.Sleep(200)
    End Sub

    '** timer
    Private Sub BackgroundTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles BackgroundTimer.Elapsed
        ' Static locals keep their values across ticks; starting at MinValue makes every job run
        ' on the first tick.
        Static CPND_DT As System.DateTime = System.DateTime.MinValue
        Static LIZ_DT As System.DateTime = System.DateTime.MinValue
        Static CHECKINOUT_DT As System.DateTime = System.DateTime.MinValue
        Static CCM_DT As System.DateTime = System.DateTime.MinValue

        BackgroundTimer.Stop()

        Try
            If LIZ_DT <= System.DateTime.Now.AddHours(-3) Then ' alle 3 Stunden liz checken
                gtliz45 = LoadLizInfo45() : LizTest45(gtliz45)
                ' Exit Sub leaves before the restart block at the end, so the timer stays stopped
                ' while the service stops.
                If CheckVersionLizOK() = False Then Me.Stop() : Exit Sub
                ' A failed check stops the service, so the stamp is set only after a check
                ' passes and the next check comes three hours later.
                LIZ_DT = System.DateTime.Now
            End If

            '** Refresh CCMDevice
            If CCM_DT <= System.DateTime.Now.AddMinutes(-5) Then
                SyncLock CCMSOAP_LockObject
                    If gIsDebug Then LogMsg(LogCat.LOG_BKGD, "Refresh CCM DeviceList")
                    CCM_SOAP.refresh()
                End SyncLock
                CCM_DT = System.DateTime.Now
            End If

            ' With a 1 s interval and the run time of each tick, this job runs about every five
            ' seconds or more. The Cisco client runs first and then the Innovaphone client, each
            ' under its own lock.
            If CPND_DT <= System.DateTime.Now.AddSeconds(-5) Then
                SyncLock CCMSOAP_LockObject
                    If gIsDebug Then LogMsg(LogCat.LOG_BKGD, "makeCPND Cisco")
                    CCM_SOAP.makeCPND()
                End SyncLock
                SyncLock INNOSOAP_LockObject
                    If gIsDebug Then LogMsg(LogCat.LOG_BKGD, "makeCPND Innovaphone")
                    INNO_SOAP.makeCPND()
                End SyncLock

                CPND_DT = System.DateTime.Now
            End If

            '** CheckinCheckout
            If CHECKINOUT_DT <= System.DateTime.Now.AddSeconds(-5) Then
                ' If work is still pending, the stamp is left unchanged, so the check is retried
                ' on the next tick.
                If checkCheckinOut_Pending(CheckinOutTimeout) = False Then
                    SyncLock CCMSOAP_LockObject
                        If gIsDebug Then LogMsg(LogCat.LOG_BKGD, "doCheckinCheckout Cisco")
                        CCM_SOAP.doCheckInCheckout(getHotLiz())
                    End SyncLock

                    SyncLock INNOSOAP_LockObject
                        '2010-09-08 Innovaphone in eigene Prozedur verlagert
                        If gIsDebug Then LogMsg(LogCat.LOG_BKGD, "doCheckinCheckout Extensions Innovaphone")
                        INNO_SOAP.makeHotCheckInOutExtension(getHotLiz)

                        ' The unused-extension and virtual-number jobs run only when InnoVirtual
                        ' is set in the registry.
                        If InnoVirtual Then
                            If gIsDebug Then LogMsg(LogCat.LOG_BKGD, "doCheckinCheckout unused Extension numbers Innovaphone")
                            INNO_SOAP.makeHotCheckInOutUnusedExt(getHotLiz)

                            If gIsDebug Then LogMsg(LogCat.LOG_BKGD, "doCheckinCheckout virtual numbers Innovaphone")
                            INNO_SOAP.makeHotCheckInOutCodes(getHotLiz)
                        End If
                    End SyncLock
                    CHECKINOUT_DT = System.DateTime.Now
                End If
            End If

        Catch ex As Exception
            LogError(ex, "Background_Timer.Elapsed", True)
        End Try

        ' This also runs after the Catch, so a failing tick never leaves the timer stopped, unless
        ' OnStop has stopped it.
        SyncLock Timer_LockObject
            If Not TimerStopped Then BackgroundTimer.Start()
        End SyncLock
    End Sub

    '*** Innovaphone
    Private Sub INNO_SOAP_CheckCPNDSiteFinished() Handles INNO_SOAP.CheckCPNDSiteFinished, CCM_SOAP.CPNDUpdateSitefinished

        Try
            Dim NowString As String = evtanexDB.DateToSQL(Now)
            evtanexDB.WriteCfg("System", "CPNDSiteFinished", NowString, -1, -1)

        Catch ex As Exception
            LogError(ex, "INNO_SOAP_CheckCPNDSiteFinished", False)

        End Try
    End Sub
    ''' <summary>
    ''' The result of CPND_SetExtension goes back to the client through the ByRef Success argument.
    ''' </summary>
    Private Sub INNO_SOAP_CheckExtension(ByVal Number As String, ByVal Name As String, ByVal STTORGID As Integer, ByVal CustomerID As Integer, ByRef Success As Boolean) Handles INNO_SOAP.CheckExtension
        Success = CPND_SetExtension(Number, Name, STTORGID, CustomerID)
    End Sub

    ''' <summary>
    ''' This event passes customerId before STTORGID, so the arguments are swapped to match the
    ''' order of CPND_SetExtension.
    ''' </summary>
    Private Sub CCM_SOAP_checkExtension(ByVal directoryNumber As String, ByVal extensionName As String, ByVal customerId As Integer, ByVal STTORGID As Integer, ByRef success As Boolean) Handles CCM_SOAP.checkExtension
        success = CPND_SetExtension(directoryNumber, extensionName, STTORGID, customerId)
    End Sub
End Class
