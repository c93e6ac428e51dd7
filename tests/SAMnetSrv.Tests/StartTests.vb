Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports Xunit
Imports SAMnetSrv

' The licence, OnStart and OnStop of the service in this process, and (Run) the built
' SAMnetSrv.exe started by 004_SAMnetSrv/start-service.sh under mono-service against the stand-ins.
Public Class StartTests
    ''' <summary>
    ''' Deriving from Service lets the test call OnStart and OnStop from inside the class.
    ''' </summary>
    Private Class TestService
        Inherits Service
        ''' <summary>Returns what was logged before OnStop.</summary>
        Public Function StartAndStop() As String
            OnStart(Nothing)
            ' The log is read before OnStop, so the result holds only what the start wrote;
            ' LogText waits 200 ms for the logger's timer.
            StartAndStop = LogText()
            OnStop()
        End Function
    End Class

    Public Sub New()
        Reset()
    End Sub

    <Theory>
    <InlineData(10, 80, True)>
    <InlineData(91, -1, False)>
    Public Sub TrialDaysCountFromTheStoredDateAndAnExpiredTrialStopsTheStart(ByVal daysAgo As Integer, ByVal daysLeft As Integer, ByVal started As Boolean)
        ' These go to the temporary registry that Reset set through MONO_REGISTRY_PATH.
        Registry.SetValue(Key, "dbServer", "127.0.0.1")
        Registry.SetValue(Key, "dbName", "srv_test")
        ' The stored date is daysAgo days back. 10 days ago gives 80 days left and 91 gives -1,
        ' both adding up to 90 days from the stored date.
        Cfg("Liz_Lizdate", MakeScramble(Now.AddDays(-daysAgo)))
        Dim log As String = New TestService().StartAndStop()
        Assert.Equal(daysLeft, gtliz45.LizDemoTage)
        Assert.Contains("Connecting to database: 127.0.0.1 - srv_test", log)
        Assert.Equal(started, log.Contains("Starting Background-Timer"))
        Assert.Equal(Not started, log.Contains("Stopping SAMnetSrv")) ' a failed start stops the service itself
        ' This is read again after OnStop, so the stop line is there whether or not the start
        ' failed.
        Assert.Contains("Stopping SAMnetSrv", LogText())
    End Sub

    <Fact>
    Public Sub MissingDatabaseEndsTheStartWithTheLoggedError()
        ' The ",1" asks for port 1 on the loopback, so the connection in OnStart fails.
        Registry.SetValue(Key, "dbServer", "127.0.0.1,1")
        Dim log As String = New TestService().StartAndStop()
        Assert.Contains("Procedure: OnStart - GetSQLConnection", log)
        Assert.DoesNotContain("Starting CCM_SOAP", log)
        Assert.Contains("Stopping SAMnetSrv", log)
    End Sub

    <Fact>
    Public Sub RunUnderMonoServiceDownloadsFromBothSystemsAndStops()
        Dim cisco As Integer = CiscoSite(), inno As Integer = OrgSite("inno")
        Dim port As Integer = FreePort()
        File.WriteAllText(Path.Combine(Dir, "users.txt"), "p202;Room 202;Room 202;room202;202;ep;;;" & vbLf & "p203;Room 203;Room 203;room203;203;ep;;;" & vbLf)
        Sql("INSERT INTO stt (orgid, rectel, CPNDComTcpip, CPNDTcpipAdr, CPNDTcpipUsr, CPNDTcpipPwd, fld_innocheckin, fld_innocheckout) VALUES (@p0, 'INNOVAPHONE', 1, @p1, 'admin', @p2, 'in', 'out')",
            inno, "127.0.0.1:" & port, MakeScramble("SECRET"))
        ' 'Old' is on the call-manager site, whose phones.xml reports 101 as "Room 101", so the
        ' download must rename it.
        Sql("INSERT INTO org00 (orgnum, orgnam, org01, autcod, fld_customerid) VALUES ('101', 'Old', @p0, 0, @p1)", cisco, Customer())
        ' Extension 203 with the code 5001 bound to it, waiting for its check-in.
        Sql("INSERT INTO org00 (orgnum, orgnam, org01, autcod, statakt, statreq, fld_customerid) VALUES ('203', 'Room 203', @p0, 0, 1, 1, @p1)", inno, Customer())
        ' The code row copies the site and customer of 203, and autnst points at 203's id.
        Sql("INSERT INTO org00 (orgnum, orgnam, org01, autcod, autnst, statakt, statreq, fld_customerid) SELECT '5001', 'Guest', org01, 1, id, 0, 1, fld_customerid FROM org00 WHERE orgnum = '203'")
        Dim standIns As New List(Of Process)
        Try
            standIns.Add(CallManager())
            standIns.Add(StandIn("PbxStandIn", "127.0.0.1:" & port & " admin SECRET " & Path.Combine(Dir, "users.txt")))
            Dim logFile As String = StartService("run", "InnoVirtual=1")
            ' Starting the service stores today's licence date, scrambled.
            Assert.Equal(Today, CDate(MakeScrambleUnDo(Sql("SELECT cfgvalue FROM cfg WHERE keyword = 'Liz_Lizdate'"))).Date)

            ' Putting the current time into the CPND timer's entry starts the download.
            Cfg("DataExchangeCPNDTimerS1", Now.ToString("yyyyMMddHHmmss") & "|1")
            ' CPND creates 202 checked in; with InnoVirtual the unused-extension check-out follows,
            ' and the code 5001 is checked in.
            WriteLogTests.WaitFor(Function() "Gesperrt".Equals(Sql("SELECT statmsg FROM org00 WHERE orgnum = '202'")) AndAlso "Freigegeben".Equals(Sql("SELECT statmsg FROM org00 WHERE orgnum = '5001'")), 60)
            Assert.Equal("101|Room 101|" & cisco, Row("SELECT orgnum, orgnam, org01 FROM org00 WHERE orgnum = '101'"))
            Assert.Equal("room202|" & inno & "|False|False", Row("SELECT orgnam, org01, statakt, statreq FROM org00 WHERE orgnum = '202'"))
            ' Both bounds use the yyyyMMddHHmmss form, so comparing them as numbers follows time
            ' order and checks that the stamp is from the last minute.
            Assert.InRange(CLng(Sql("SELECT cfgvalue FROM cfg WHERE keyword = 'CPNDSiteFinished'")), CLng(Now.AddMinutes(-1).ToString("yyyyMMddHHmmss")), CLng(Now.ToString("yyyyMMddHHmmss")))
            Service("stop")
            Assert.Contains("Stopping SAMnetSrv", File.ReadAllText(logFile))
        Finally
            Service("stop")
            For Each p As Process In standIns
                p.Kill()
            Next
        End Try
    End Sub

    ' Cisco raises its own site-finished event, which the service handles as Innovaphone's.
    <Fact>
    Public Sub RunWithCiscoSitesAloneWritesCpndSiteFinished()
        ' This test has no PBX site, so only the call manager's own site-finished event can write
        ' CPNDSiteFinished.
        CiscoSite()
        Dim callManagerStandIn As Process = CallManager()
        Try
            StartService("run-cisco")
            Cfg("DataExchangeCPNDTimerS1", Now.ToString("yyyyMMddHHmmss") & "|1")
            ' Waits only for the row to appear; its value is not checked.
            WriteLogTests.WaitFor(Function() Sql("SELECT cfgvalue FROM cfg WHERE keyword = 'CPNDSiteFinished'") IsNot Nothing, 60)
        Finally
            Service("stop")
            callManagerStandIn.Kill()
        End Try
    End Sub

    ' Here InstallUtil cannot be found, and the exe ends right after; its error is in the log.
    <Fact>
    Public Sub RegisterWithoutInstallUtilLogsTheError()
        ' The override goes to the registry that Reset set for this process, and the child mono
        ' inherits it.
        Registry.SetValue(Key & "Logging", "_LogPathOverride", Path.Combine(Dir, "svc") & "/")
        ' Flush writes the key to disk before the child process reads it.
        Registry.LocalMachine.OpenSubKey("SOFTWARE\EvtaNex\SAMnetSrv\Logging").Flush()
        ' "/service" tries to register through InstallUtil, and the exe ends without the timer.
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", Path.Combine(Root, "004_SAMnetSrv/src/bin/Debug/net48/SAMnetSrv.exe") & " /service") With {.UseShellExecute = False})
        Assert.True(p.WaitForExit(60000))
        Assert.Contains("Procedure: RegisterService", File.ReadAllText(Path.Combine(Dir, "svc", "SAMnetSrv.log")))
    End Sub

    ''' <summary>A Cisco site whose call manager (see CallManager) reports extension 101.</summary>
    Private Function CiscoSite() As Integer
        Dim cisco As Integer = OrgSite("cisco")
        File.WriteAllText(Path.Combine(Dir, "phones.xml"), "<callmanager><server address='127.0.0.31' version='v4'><phone name='SEP0000000000C1' ip='127.0.2.1'>" &
                          "<line dn='101' display='Room 101' /></phone></server></callmanager>")
        Sql("INSERT INTO stt (orgid, rectel, CPNDComTcpip, CPNDTcpipAdr, CPNDTcpipUsr, CPNDTcpipPwd) VALUES (@p0, 'CISCO', 1, '127.0.0.31', 'axl', @p1)", cisco, MakeScramble("secret"))
        Return cisco
    End Function

    Private Shared Function CallManager() As Process
        Return StandIn("CallManagerStandIn", "--data " & Path.Combine(Dir, "phones.xml") & " --user axl --password secret")
    End Function

    ''' <summary>
    ''' Returns the id of the new org01 row, which is used as the site.
    ''' </summary>
    Private Function OrgSite(ByVal name As String) As Integer
        Sql("INSERT INTO org01 (orgnum) VALUES (@p0)", name)
        Return Sql("SELECT id FROM org01 WHERE orgnum = @p0", name)
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>A stand-in from stubs/, once it has printed its first line.</summary>
    Private Shared Function StandIn(ByVal name As String, ByVal args As String) As Process
        Dim p As Process = Process.Start(New ProcessStartInfo("dotnet", Path.Combine(Root, "stubs", name, "bin/Debug/net10.0", name & ".dll") & " " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        p.StandardOutput.ReadLine()
        Return p
    End Function

    ''' <summary>The service started on srv_test under mono-service, once its timer runs; returns its log file.</summary>
    Private Shared Function StartService(ByVal logDir As String, Optional ByVal args As String = "") As String
        Dim logFile As String = Path.Combine(Dir, logDir, "SAMnetSrv.log")
        ' The log path override puts each run's log under its own folder in Dir.
        Service("--no-daemon dbServer=127.0.0.1 dbName=srv_test " & args & " _LogPathOverride=" & Path.Combine(Dir, logDir) & "/")
        ' Waits for "Starting Background-Timer", which is written once the start has passed the
        ' database and licence steps.
        WriteLogTests.WaitFor(Function() File.Exists(logFile) AndAlso File.ReadAllText(logFile).Contains("Starting Background-Timer"), 60)
        Return logFile
    End Function

    ''' <summary>start-service.sh with the registry and lock file in the test folder; waits unless it starts --no-daemon.</summary>
    Private Shared Sub Service(ByVal args As String)
        Dim info As New ProcessStartInfo("bash", Path.Combine(Root, "004_SAMnetSrv", "start-service.sh") & " " & args) With {.UseShellExecute = False, .RedirectStandardError = True}
        ' "runreg" is kept apart from the in-process registry under "reg", so the service's
        ' registry writes do not reach the in-process tests.
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Dir, "runreg")
        info.EnvironmentVariables("SAMNET_LOCK") = Path.Combine(Dir, "run.lock")
        Dim p As Process = Process.Start(info)
        ' "--no-daemon" keeps the script in the foreground, so it is not waited for; "stop" and
        ' other calls are waited for until they end.
        If Not args.StartsWith("--no-daemon") Then p.WaitForExit()
    End Sub
End Class
