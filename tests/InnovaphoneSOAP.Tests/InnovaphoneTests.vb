Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Net
Imports Innovaphone_SOAP
Imports Xunit

''' <summary>
''' clsInnovaphone created as the service creates it, against the database stand-in
''' (inno_test) and a PBX stand-in started for each test on a free loopback port.
''' </summary>
Public Class InnovaphoneTests
    Implements IDisposable

    ''' <summary>
    ''' Used by the Sql helper for setup and checks; clsInnovaphone reaches the same inno_test
    ''' database through the server and name given in StartInno.
    ''' </summary>
    Private Const ConnStr As String = "Data Source=127.0.0.1;Initial Catalog=inno_test;User ID=evtanex;Password=x"
    ' Sites store their password scrambled: this is 004's MakeScramble("SECRET").
    Private Const ScrambledPwd As String = "RO@^@R"
    ''' <summary>
    ''' A fixed folder shared by all tests of the class: it holds users.txt for the PBX process and
    ''' is passed to clsInnovaphone as its folder.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "InnovaphoneSOAP.Tests")
    Private pbx As Process
    Private pbxAddr As String
    ''' <summary>
    ''' WithEvents connects the Handles methods below to whichever instance StartInno assigned last.
    ''' </summary>
    Private WithEvents inno As clsInnovaphone
    ''' <summary>
    ''' Each CheckExtension event adds one Number=Name@STTORGID entry, in the order the events
    ''' arrive.
    ''' </summary>
    Private ReadOnly found As New List(Of String)
    Private sitesFinished As Integer
    ''' <summary>
    ''' When set, the first CheckExtension sets TerminateProgram on the class.
    ''' </summary>
    Private stopAfterFirst As Boolean

    ''' <summary>
    ''' xUnit runs this constructor before each test. It empties the site and extension tables,
    ''' removes the CPND and code settings and any timer rows earlier tests added, and resets the
    ''' version to 4.05.00.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        Sql("DELETE FROM org00")
        Sql("DELETE FROM stt")
        Sql("DELETE FROM cfg WHERE section IN ('InnovaCPND', 'InnovaCODE') OR keyword LIKE 'CPND%' OR keyword LIKE 'DataExchangeCPNDTimer%'")
        Sql("UPDATE ver SET vernum = '4.05.00'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only a PBX process that is still running is killed; pbx stays Nothing in tests that
        ' start none.
        If pbx IsNot Nothing AndAlso Not pbx.HasExited Then pbx.Kill() : pbx.WaitForExit()
    End Sub

    <Theory>
    <InlineData("4.05.00", "in")>
    <InlineData("4.00.30", "ini-in")>
    Public Sub StartFindsInnovaphoneSitesAndTheirFilters(ByVal version As String, ByVal checkinFilter As String)
        StartPbx(U("1", "Room 101", "room101", "101"))
        Sql("UPDATE ver SET vernum = @p0", version)
        Dim stt = AddSite(1)
        ' Only sites 1 and 2 are active with a recorder type beginning with INNOVAPHONE, so the
        ' two finished sites asserted below show that the CISCO site and the inactive one are
        ' skipped.
        AddSite(2, "INNOVAPHONE IP800")
        AddSite(3, "CISCO")
        AddSite(4, "INNOVAPHONE", False)
        ' A per-site checkin filter keyed by sttid. With version 4.05.00 the filter written is the
        ' site's fld_innocheckin, "in"; with 4.00.30 it is this "ini-in" value.
        Cfg("InnovaCPND", "Checkin" & stt, "ini-in")
        AddExt("101", "Room 101", False, True)
        StartInno()
        inno.makeHotCheckInOutExtension(True)
        Assert.Equal(2, sitesFinished)
        ' Field 6 of the user line is the filter, in the layout documented at U.
        Assert.Equal(checkinFilter, PbxUser("101")(6))
    End Sub

    <Fact>
    Public Sub DownloadPagesAndRaisesCheckExtensionPerUser()
        ' There are 105 generic users, 1001 to 1105, plus six special ones. The test expects 107
        ' distinct reports, including the last generic user, the map-type reception and the
        ' custom-type user.
        Dim users = Enumerable.Range(1001, 105).Select(Function(i) U("g" & i, "Phone " & i, "p" & i, i.ToString)).ToList()
        users.Add(U("m", "Reception", "reception", "100", "map"))
        users.Add(U("x", "Custom", "custom", "700", "xyz"))
        users.Add(U("c", "Code", "95001", "5001"))
        users.Add(U("t", "Trunk", "trunk", "600", "gw"))
        users.Add(U("g1001", "Zz copy", "copy", "800"))
        users.Add(U("n", "No number", "nonum", ""))
        StartPbx(users.ToArray())
        Dim stt = AddSite(1)
        ' This site's codes take prefix 9, the form the code user's h323 95001 has.
        Cfg("InnovaCODE", "Prefix" & stt, "9")
        ' Listing xyz as a custom type is what lets the xyz user's extension 700 be reported.
        Cfg("InnovaCPND", "CustomTypes", "xyz|")
        ' Direction 0 with a pending manual request makes makeCPND read users from the PBX and
        ' raise CheckExtension.
        StartInnoWithCPND(0)
        inno.makeCPND()
        Assert.Equal(107, found.Count)
        Assert.Equal(107, found.Distinct().Count())
        Assert.Contains("1105=p1105@1", found)
        Assert.Contains("100=reception@1", found)
        Assert.Contains("700=custom@1", found)
        Assert.Equal(1, sitesFinished)
    End Sub

    <Fact>
    Public Sub DailyScheduleDownloadsOnceInItsHour()
        ' If the hour would change within five seconds, the test waits six so that both makeCPND
        ' calls fall in the same hour as the HH:30 time written below.
        If Now.AddSeconds(5).Hour <> Now.Hour Then Threading.Thread.Sleep(6000)
        StartPbx(U("1", "Room 101", "room101", "101"))
        AddSite(1)
        Cfg("System", "CPNDIntervall", "2")
        ' Interval 2 with a time in the current hour; the second makeCPND in that hour must not
        ' download again, so found holds one entry.
        Cfg("System", "CPNDZeit", Now.ToString("HH:30"))
        StartInno()
        inno.makeCPND()
        inno.makeCPND()
        Assert.Equal({"101=room101@1"}, found)
    End Sub

    <Fact>
    Public Sub DownloadWithRefusedLoginEndsTheRun()
        StartPbx(U("1", "Room 101", "room101", "101"))
        AddSite(1)
        ' With this password the PBX refuses the login: no extension is reported and no site is
        ' counted as finished.
        Sql("UPDATE stt SET CPNDTcpipPwd = 'x'")
        StartInnoWithCPND(0)
        inno.makeCPND()
        Assert.Empty(found)
        Assert.Equal(0, sitesFinished)
    End Sub

    <Fact>
    Public Sub ManualGroupWhoseNameIsPartOfAnotherStillDownloads()
        StartPbx(U("1", "Room 101", "room101", "101"))
        AddSite(1)
        ' The direction is read when the class starts, so it is written before StartInno; the
        ' timer rows are written after it.
        Cfg("System", "CPNDUpdateRichtung", "0")
        StartInno()
        ' Two manual requests whose keyword suffixes are Floor12 and Floor1, one contained in the
        ' other, a second apart. Each makeCPND serves one, giving two identical reports.
        Cfg("System", "DataExchangeCPNDTimerFloor12", Now.ToString("yyyyMMddHHmmss") & "00")
        Cfg("System", "DataExchangeCPNDTimerFloor1", Now.AddSeconds(1).ToString("yyyyMMddHHmmss") & "00")
        inno.makeCPND()
        inno.makeCPND()
        Assert.Equal({"101=room101@1", "101=room101@1"}, found)
    End Sub

    <Fact>
    Public Sub UploadWritesOrg00NamesToThePbx()
        StartPbx(U("1", "Old", "old", "101"))
        AddSite(1)
        AddExt("101", "Room 101 Smith", True, True)
        StartInnoWithCPND(1)
        inno.makeCPND()
        ' Fields 1 to 3 (cn, dn, h323) all take the org00 name after the upload.
        Assert.Equal({"Room 101 Smith", "Room 101 Smith", "Room 101 Smith"}, PbxUser("101").Skip(1).Take(3))
    End Sub

    <Fact>
    Public Sub UploadGoesOnPastAnExtensionWithoutName()
        StartPbx(U("1", "Old", "old", "101"))
        AddSite(1)
        ' Nothing reaches the database as NULL through the Sql helper; the upload must pass this
        ' row and still write 101.
        AddExt("100", Nothing, True, True)
        AddExt("101", "Room 101 Smith", True, True)
        StartInnoWithCPND(1)
        inno.makeCPND()
        Assert.Equal("Room 101 Smith", PbxUser("101")(1))
    End Sub

    <Fact>
    Public Sub CheckInAndOutSetFiltersAndWriteStatus()
        StartPbx(U("1", "Room 101", "room101", "101"), U("2", "Room 102", "room102", "102"))
        AddSite(1)
        ' 101 is requested but not active, so it is checked in; 102 is active but not requested,
        ' so it is checked out; 999 has no PBX user.
        Dim checkin = AddExt("101", "Guest A", False, True)
        Dim checkout = AddExt("102", "Room 102", True, False)
        Dim unknown = AddExt("999", "Nowhere", False, True)
        StartInno()
        inno.makeHotCheckInOutExtension(False)
        ' With False the rows keep the status they were inserted with.
        Assert.Equal("False/True/", Status(checkin))
        inno.makeHotCheckInOutExtension(True)
        ' cn and h323 take the guest name, dn keeps Room 101, and both filter fields get the
        ' site's checkin filter "in".
        Assert.Equal({"Guest A", "Room 101", "Guest A", "101", "ep", "in", "in"}, PbxUser("101").Skip(1).Take(7))
        Assert.Equal({"out", "out"}, PbxUser("102").Skip(6).Take(2))
        ' Check-in sets both flags with Freigegeben, check-out clears them with Gesperrt, and the
        ' unknown number gets both cleared with Fehler.
        Assert.Equal("True/True/Freigegeben", Status(checkin))
        Assert.Equal("False/False/Gesperrt", Status(checkout))
        Assert.Equal("False/False/Fehler", Status(unknown))
    End Sub

    ' A number the PBX lacks: not found among its users, or (no users at all) a failed search.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub CheckInOfANumberThePbxLacksEndsItsSessions(ByVal pbxHasUsers As Boolean)
        ' Either one user that does not match 999 or an empty user list; both cases must end with
        ' error status and no session left open on the PBX.
        StartPbx(If(pbxHasUsers, {U("1", "Room 101", "room101", "101")}, {}))
        AddSite(1)
        Dim unknown = AddExt("999", "Nowhere", False, True)
        StartInno()
        inno.makeHotCheckInOutExtension(True)
        Assert.Equal("False/False/Fehler", Status(unknown))
        Assert.Equal("", PbxGet("sessions"))
    End Sub

    <Fact>
    Public Sub SuppressNameChangeKeepsThePbxNamesOnCheckIn()
        StartPbx(U("1", "Room 101", "room101", "101"))
        AddSite(1)
        AddExt("101", "Guest A", False, True)
        StartInno(suppressNameChange:=True)
        inno.makeHotCheckInOutExtension(True)
        ' With suppressNameChange, cn, dn and h323 keep the PBX values while both filters are
        ' still set.
        Assert.Equal({"Room 101", "Room 101", "room101", "101", "ep", "in", "in"}, PbxUser("101").Skip(1).Take(7))
    End Sub

    <Fact>
    Public Sub ReleasedExtensionWithoutCodeGetsCheckOutFilter()
        StartPbx(U("1", "Room 101", "room101", "101"), U("2", "Room 102", "room102", "102"))
        AddSite(1)
        Dim free = AddExt("101", "Room 101", True, True)
        Dim bound = AddExt("102", "Room 102", True, True)
        ' A code row bound to 102 through autnst; 101 has no code bound, so only 101 gets the
        ' checkout filter and the Gesperrt status.
        AddExt("5001", "Guest", False, False, bound)
        StartInno()
        inno.makeHotCheckInOutUnusedExt(True)
        Assert.Equal("out", PbxUser("101")(6))
        Assert.Equal("False/False/Gesperrt", Status(free))
        Assert.Equal("", PbxUser("102")(6))
        ' The bound extension stays untouched, with an empty filter and its inserted status.
        Assert.Equal("True/True/", Status(bound))
    End Sub

    <Fact>
    Public Sub CodeRenamesItsExtensionOnCheckInAndRestoresItOnCheckOut()
        StartPbx(U("1", "Room 101", "room101", "101"))
        Dim stt = AddSite(1)
        Cfg("InnovaCODE", "Prefix" & stt, "9")
        Dim ext = AddExt("101", "Room 101", True, True)
        ' A code row requesting check-in and bound to extension 101.
        Dim code = AddExt("5001", "Guest Smith", False, True, ext)
        StartInno()
        inno.makeHotCheckInOutCodes(True)
        ' Check-in copies the code's name into cn and dn and writes prefix plus code, 9 and 5001,
        ' as h323 95001.
        Assert.Equal({"Guest Smith", "Guest Smith", "95001", "101", "ep", "in", "in"}, PbxUser("101").Skip(1).Take(7))
        Assert.Equal("True/True/Freigegeben", Status(code))
        ' With statreq cleared, the next run checks the code out.
        Sql("UPDATE org00 SET statreq = 0 WHERE id = @p0", code)
        inno.makeHotCheckInOutCodes(True)
        ' Check-out restores Room 101 to cn, dn and h323 and sets the checkout filter "out".
        Assert.Equal({"Room 101", "Room 101", "Room 101", "101", "ep", "out", "out"}, PbxUser("101").Skip(1).Take(7))
        Assert.Equal("False/False/Gesperrt", Status(code))
        ' Check-out also clears the code's binding to its extension.
        Assert.Equal(DBNull.Value, Sql("SELECT autnst FROM org00 WHERE id = @p0", code))
    End Sub

    <Fact>
    Public Sub TerminateProgramStopsTheDownloadBetweenExtensions()
        StartPbx(U("1", "Room 101", "room101", "101"), U("2", "Room 102", "room102", "102"))
        AddSite(1)
        StartInnoWithCPND(0)
        stopAfterFirst = True
        inno.makeCPND()
        Assert.Equal({"101=room101@1"}, found)
    End Sub

    ''' <summary>
    ''' Records each reported extension and sets Success to True by reference.
    ''' </summary>
    Private Sub inno_CheckExtension(ByVal Number As String, ByVal Name As String, ByVal STTORGID As Integer, ByVal CustomerID As Integer, ByRef Success As Boolean) Handles inno.CheckExtension
        found.Add(Number & "=" & Name & "@" & STTORGID)
        Success = True
        If stopAfterFirst Then inno.TerminateProgram = True
    End Sub

    Private Sub inno_CheckCPNDSiteFinished() Handles inno.CheckCPNDSiteFinished
        sitesFinished += 1
    End Sub

    Private Sub StartInno(Optional ByVal suppressNameChange As Boolean = False)
        ' Server and database match ConnStr; settings the class reads at start must be in cfg
        ' before this call.
        inno = New clsInnovaphone("127.0.0.1", "inno_test", 1, False, dir, suppressNameChange)
    End Sub

    ' The CPND direction (read at start), then a manual CPND request (read by makeCPND).
    Private Sub StartInnoWithCPND(ByVal direction As Integer)
        Cfg("System", "CPNDUpdateRichtung", direction.ToString())
        StartInno()
        ' The current ticks make each request keyword unique; the value is the time as
        ' yyyyMMddHHmmss followed by two zeros.
        Cfg("System", "DataExchangeCPNDTimerT" & Now.Ticks, Now.ToString("yyyyMMddHHmmss") & "00")
    End Sub

    ' A stand-in user line: guid;cn;dn;h323;e164;type;filter;cd-filter;hw-id
    Private Shared Function U(ByVal guid As String, ByVal cn As String, ByVal h323 As String, ByVal e164 As String, Optional ByVal type As String = "ep") As String
        ' cn fills both the cn and dn fields, while the filter, cd-filter and hw-id fields start
        ' empty.
        Return String.Join(";", guid, cn, cn, h323, e164, type, "", "", "")
    End Function

    Private Sub StartPbx(ByVal ParamArray users() As String)
        Dim usersFile = Path.Combine(dir, "users.txt")
        ' The user list is written before the process starts, which reads it from the path given
        ' on its command line.
        File.WriteAllLines(usersFile, users)
        ' Port 0 lets the system pick a free port, which is read and released for the PBX process
        ' to bind.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        pbxAddr = "127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output folder to the folder holding the solution file, which the
        ' PBX assembly path below is relative to.
        Do Until File.Exists(Path.Combine(root, "SAMnet.sln"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Dim dll = Path.Combine(root, "stubs/PbxStandIn/bin/Debug/net10.0/PbxStandIn.dll")
        ' The address, account and users file are passed as arguments; standard output is
        ' redirected so its first line can be read.
        pbx = Process.Start(New ProcessStartInfo("dotnet", String.Join(" ", dll, pbxAddr, "admin SECRET", usersFile)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading the first line blocks until the process reports it is listening, so requests
        ' made after StartPbx find it ready.
        pbx.StandardOutput.ReadLine() ' "PbxStandIn listening on ..."
    End Sub

    ' The stand-in's user with that e164, read back from it.
    Private Function PbxUser(ByVal e164 As String) As String()
        ' Splits the listing on LF and returns the first line whose field 4, e164, matches; First
        ' throws if no line does.
        Return PbxGet("users").Split(ChrW(10)).Select(Function(line) line.Split(";"c)).First(Function(f) f.Length > 4 AndAlso f(4) = e164)
    End Function

    ' The stand-in's answer to GET /users or /sessions.
    Private Function PbxGet(ByVal what As String) As String
        ' Requests carry the same account the PBX process was started with.
        Dim wc As New WebClient With {.Credentials = New NetworkCredential("admin", "SECRET")}
        Return wc.DownloadString("http://" & pbxAddr & "/" & what)
    End Function

    Private Function AddSite(ByVal orgid As Integer, Optional ByVal rectel As String = "INNOVAPHONE", Optional ByVal active As Boolean = True) As Integer
        ' The site stores the scrambled password and the current pbxAddr, with "in" and "out" as
        ' its checkin and checkout filters.
        Sql("INSERT INTO stt (orgid, rectel, CPNDComTcpip, CPNDTcpipAdr, CPNDTcpipUsr, CPNDTcpipPwd, fld_innocheckin, fld_innocheckout) VALUES (@p0, @p1, @p2, @p3, 'admin', @p4, 'in', 'out')", orgid, rectel, active, pbxAddr, ScrambledPwd)
        ' Returns the generated sttid, which tests use to build per-site cfg keywords such as
        ' Prefix or Checkin.
        Return Sql("SELECT sttid FROM stt WHERE orgid = @p0", orgid)
    End Function

    ' An extension of site 1 (code row bound to extension autnst when given) for the default customer.
    Private Function AddExt(ByVal num As String, ByVal name As String, ByVal statakt As Boolean, ByVal statreq As Boolean, Optional ByVal autnst As Object = Nothing) As Integer
        ' autcod is true exactly when autnst is given; the customer is the lowest id in
        ' tbl_customer.
        Sql("INSERT INTO org00 (orgnum, orgnam, statakt, statreq, autcod, autnst, org01, fld_customerid) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 1, @p6)", num, name, statakt, statreq, autnst IsNot Nothing, autnst, Sql("SELECT min(id) FROM tbl_customer"))
        ' The lookup by orgnum assumes each number is inserted only once per test.
        Return Sql("SELECT id FROM org00 WHERE orgnum = @p0", num)
    End Function

    ' statakt/statreq/statmsg of an org00 row.
    Private Function Status(ByVal id As Integer) As String
        ' Runs three queries; a NULL statmsg prints as empty through DBNull.ToString, giving for
        ' example "False/True/".
        Return String.Join("/", {"statakt", "statreq", "statmsg"}.Select(Function(c) Sql("SELECT " & c & " FROM org00 WHERE id = @p0", id).ToString()))
    End Function

    Private Sub Cfg(ByVal section As String, ByVal keyword As String, ByVal value As String)
        Sql("INSERT INTO cfg (section, keyword, cfgvalue) VALUES (@p0, @p1, @p2)", section, keyword, value)
    End Sub

    Private Shared Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using c As New SqlConnection(ConnStr), cmd As New SqlCommand(text, c)
            For i = 0 To values.Length - 1
                ' Nothing becomes DBNull, because a parameter whose value is Nothing counts as not
                ' supplied.
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            c.Open()
            ' Returns the first cell of the first row, or Nothing when there is none, as for
            ' inserts and updates.
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class
