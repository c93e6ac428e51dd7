Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Xml
Imports CiscoSOAP
Imports Xunit

''' <summary>
''' The Cisco jobs through cls_main as the service creates it, against the database stand-in
''' (cisco_test) and a call-manager stand-in started per test: site A answers as v4 (http) on
''' 127.0.0.21, site B as v5x (https:8443) on 127.0.0.22, and nothing answers for the first site,
''' 127.0.0.23. Needs MONO_IOMAP=all (the log path is built with "\").
''' </summary>
Public Class CiscoJobsTests
  Implements IDisposable

  Private Const Db As String = "Data Source=127.0.0.1;Initial Catalog=cisco_test;User ID=evtanex;Password=YOUR_DB_PASSWORD"
  ''' <summary>
  ''' xUnit creates a new instance for each test, so each test gets its own folder for phones.xml
  ''' and the log files, and Dispose removes it.
  ''' </summary>
  Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "cisco-" & Guid.NewGuid().ToString("N"))
  Private ReadOnly standIn As Process
  ''' <summary>
  ''' Maps a site address to the id of its org01 row; ids maps an extension number to the id of its
  ''' org00 row.
  ''' </summary>
  Private ReadOnly sites As New Dictionary(Of String, Integer)
  Private ReadOnly ids As New Dictionary(Of String, Integer)
  Private ReadOnly customer As Integer
  ''' <summary>
  ''' Collects every checkExtension event as "dn=name@customer/sttOrgId", so the download tests can
  ''' compare sorted lists.
  ''' </summary>
  Private ReadOnly seen As New List(Of String)

  Public Sub New()
    Directory.CreateDirectory(root)
    File.WriteAllText(Path.Combine(root, "phones.xml"), "<callmanager><server address='127.0.0.21' version='v4'>" &
      "<phone name='SEP0000000000A1' ip='127.0.1.1'><line dn='101' display='' label='Room 101'/><line dn='102' display='Bar'/></phone>" &
      "<phone name='SEP0000000000A2' ip='127.0.1.2'><line dn='101' display='' label='Room 101'/></phone></server>" &
      "<server address='127.0.0.22' version='v5x'><phone name='SEP0000000000B1' ip='127.0.1.3'><line dn='201' display='Suite 201' label='201 Suite'/></phone></server></callmanager>")
    ' Clears rows left from earlier runs; in cfg only SiteTableId survives.
    For Each t As String In {"org00", "stt", "css", "cpnd", "org01"}
      Sql("delete from " & t)
    Next
    Sql("delete from cfg where keyword <> 'SiteTableId'")
    customer = Sql("select min(id) from tbl_customer")
    For Each adr As String In {"127.0.0.23", "127.0.0.21", "127.0.0.22"}
      Sql("insert into org01 (orgnum) values (@p0)", adr)
      sites(adr) = Sql("select id from org01 where orgnum = @p0", adr)
      ' Each site row enables the TCP/IP link and stores the password in the scrambled form the
      ' program expects, with the same user and password the call-manager process is started with.
      Sql("insert into stt (orgid, rectel, CPNDComTcpip, CPNDTcpipAdr, CPNDTcpipUsr, CPNDTcpipPwd) values (@p0, 'CISCO', @p1, @p2, 'axl', @p3)", sites(adr), True, adr, Scramble("secret"))
    Next
    ' Only site B gets a CSS row, marked as the default for check-out but not for check-in.
    Sql("insert into css (sttid, cssname, isdefaultcheckin, isdefaultcheckout) select sttid, 'B_Locked', @p1, @p2 from stt where CPNDTcpipAdr = @p0", "127.0.0.22", False, True)
    ' Every row has a pending lock request (statreq 0, statmsg "!").
    For Each row As Object() In {New Object() {"101", "127.0.0.21", "Smith", "Mr", Nothing, "A_Out_Row"}, New Object() {"102", "127.0.0.21", "Bar", Nothing, Nothing, Nothing},
                                 New Object() {"105", "127.0.0.21", "Ghost", Nothing, Nothing, Nothing}, New Object() {"201", "127.0.0.22", "Jones", "Dr", "de", Nothing},
                                 New Object() {"301", "127.0.0.23", "Far", Nothing, Nothing, Nothing}}
      ' @p6 fills both autcod and statreq with False, and statakt is True. The row fields are
      ' number, site, name, title, language and check-out CSS; only 101 has its own check-out CSS.
      Sql("insert into org00 (orgnum, org01, orgnam, userstate, ccmlanguage, ccmcsscheckout, fld_hotorigname, autcod, statreq, statakt, statmsg, fld_customerid) " &
          "values (@p0, @p1, @p2, @p3, @p4, @p5, 'Guest', @p6, @p6, @p7, '!', @p8)", row(0), sites(row(1)), row(2), row(3), row(4), row(5), False, True, customer)
      ids(row(0)) = Sql("select id from org00 where orgnum = @p0", row(0))
    Next
    ' Started last: a constructor that fails leaves no process behind.
    Dim info As New ProcessStartInfo("dotnet", """" & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/CallManagerStandIn/bin/Debug/net10.0/CallManagerStandIn.dll")) & """ --data """ & Path.Combine(root, "phones.xml") & """ --user axl --password secret")
    info.UseShellExecute = False
    info.RedirectStandardOutput = True
    standIn = Process.Start(info)
    Dim line As String
    ' Reads output lines until "ready"; if the process exits first, ReadLine gives Nothing and the
    ' assert fails the constructor.
    Do
      line = standIn.StandardOutput.ReadLine()
    Loop Until line Is Nothing OrElse line = "ready"
    Assert.Equal("ready", line)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' The process reads phones.xml from root, so it is stopped and awaited before the folder is
    ' deleted.
    standIn.Kill()
    standIn.WaitForExit()
    Directory.Delete(root, True)
  End Sub

  Private Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
    Using con As New SqlConnection(Db), cmd As New SqlCommand(text, con)
      con.Open()
      For i As Integer = 0 To values.Length - 1
        cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
      Next
      Return cmd.ExecuteScalar()
    End Using
  End Function

  ''' <summary>The site password as the program stores it (004's MakeScramble; 002 undoes it).</summary>
  Private Shared Function Scramble(ByVal text As String) As String
    Dim result As String = ""
    For j As Integer = 1 To Len(text)
      ' Each character code is raised by 100 modulo 256 and XORed with a position-dependent byte
      ' between 224 and 255. For example, "s" (115) at position 1 becomes 215 Xor 229, which is
      ' 50.
      result &= Chr(((Asc(Mid(text, j, 1)) + 100) Mod 256) Xor (((j + 100) Mod 32) + 224))
    Next
    Return result
  End Function

  Private Function Start() As cls_main
    Dim main As New cls_main("127.0.0.1", "cisco_test", 1, True, root, 30)
    ' Every extension the program reports is recorded and answered as accepted.
    AddHandler main.checkExtension, AddressOf OnCheckExtension
    Return main
  End Function

  Private Sub OnCheckExtension(ByVal dn As String, ByVal name As String, ByVal customerId As Integer, ByVal sttOrgId As Integer, ByRef success As Boolean)
    seen.Add(dn & "=" & name & "@" & customerId & "/" & sttOrgId)
    success = True
  End Sub

  ''' <summary>A manual CPND group (cfg timer row, active) with the given extensions.</summary>
  Private Sub Group(ByVal name As String, ByVal ParamArray orgnums() As String)
    ' The group's timer row holds the current time in yyyyMMddHHmmss form followed by "|1"; each
    ' cpnd row ties one extension to the group.
    Sql("insert into cfg (section, keyword, cfgvalue) values ('System', @p0, @p1)", "DataExchangeCPNDTimer" & name, Now.ToString("yyyyMMddHHmmss") & "|1")
    For Each orgnum As String In orgnums
      Sql("insert into cpnd (cpndorgid, cpndgroup, cpndtimestamp) values (@p0, @p1, @p2)", ids(orgnum), name, Now)
    Next
  End Sub

  ''' <summary>Sends a request to the stand-in of a site: its state (GET) or an executeSQLUpdate.</summary>
  Private Function CallManager(ByVal phone As String, Optional ByVal sql As String = Nothing) As XmlDocument
    ' Only B1 lives on site B (https on 8443); every other phone name is routed to site A over
    ' http.
    Dim url As String = If(phone.EndsWith("B1"), "https://127.0.0.22:8443/", "http://127.0.0.21/")
    Dim doc As New XmlDocument()
    Using web As New WebClient()
      web.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("axl:secret"))
      If sql Is Nothing Then
        doc.LoadXml(web.DownloadString(url & "state"))
      Else
        ' The AXL path depends on the site's version: "axl/" for v5x and the soapisapi.dll path
        ' for v4. The SQL is escaped so that quotes and angle brackets survive inside the XML
        ' body.
        doc.LoadXml(web.UploadString(url & If(phone.EndsWith("B1"), "axl/", "CCMApi/AXL/V1/soapisapi.dll"), "<e:Envelope xmlns:e='http://schemas.xmlsoap.org/soap/envelope/'><e:Body><executeSQLUpdate><sql>" & SecurityElement.Escape(sql) & "</sql></executeSQLUpdate></e:Body></e:Envelope>"))
      End If
    End Using
    Return doc
  End Function

  ''' <summary>label|display|alerting name of one line, then css|language|resets of its phone.</summary>
  Private Function State(ByVal phone As String, ByVal dn As String) As String
    Dim p As XmlElement = CallManager(phone).SelectSingleNode("/server/phone[@name='" & phone & "']")
    Dim l As XmlElement = p.SelectSingleNode("line[@dn='" & dn & "']")
    ' For example, "101 Mr Smith|Mr Smith|||en|1" is the label, the display, an empty alerting
    ' name, an empty CSS, the language en and one reset.
    Return String.Join("|", l.GetAttribute("label"), l.GetAttribute("display"), l.GetAttribute("alertingname"), p.GetAttribute("css"), p.GetAttribute("language"), p.GetAttribute("resets"))
  End Function

  Private Function LogCount(ByVal text As String) As Integer
    Dim log As String = Path.Combine(root, "CCM_SOAP.log")
    ' Counts occurrences by the shrink in length. For example, a 100-character log that drops to
    ' 80 after removing a 10-character text holds it twice. A missing log counts 0.
    Return If(File.Exists(log), (ReadLog(log).Length - ReadLog(log).Replace(text, "").Length) \ text.Length, 0)
  End Function

  Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
    ' Polls every 50 ms for up to 10 seconds and then returns silently, leaving the failure to the
    ' assert that follows.
    Dim until As Date = Now.AddSeconds(10)
    While Not condition() AndAlso Now < until
      Threading.Thread.Sleep(50)
    End While
  End Sub

  <Fact>
  Public Sub StartAndRefresh_FindTheDevicesOfEachSite()
    Dim main As cls_main = Start()
    Assert.Equal("SEP0000000000A1|SEP0000000000A2", main.getMacById(ids("101")))
    Assert.Equal("SEP0000000000B1", main.getMacById(ids("201")))
    ' Extension 301 belongs to the site that never answers, so it has no device.
    Assert.Equal("", main.getMacById(ids("301")))

    CallManager("A2", "insert into devicenumplanmap (fkdevice, fknumplan, numplanindex, display) select d.pkid, n.pkid, 2, 'Bar' from device d, numplan n where d.name = 'SEP0000000000A2' and n.dnorpattern = '102'")
    Assert.Equal("SEP0000000000A1", main.getMacById(ids("102")))
    main.refresh()
    Assert.Equal("SEP0000000000A1|SEP0000000000A2", main.getMacById(ids("102")))
  End Sub

  <Fact>
  Public Sub Start_TakesACssRowWhoseOtherDefaultFlagIsNull()
    Sql("update css set isdefaultcheckin = null")
    Dim main As cls_main = Start()
    main.doCheckInCheckout(False)
    Assert.Equal("201 Dr Guest|201 Dr Guest|Dr Guest|B_Locked|de|1", State("SEP0000000000B1", "201"))
  End Sub

  <Fact>
  Public Sub Cfg_WriteCFG_DeletesASectionAKeyAndDuplicateKeys()
    Dim main As cls_main = Start()
    Dim writeCFG As Reflection.MethodInfo = GetType(cls_main).Assembly.GetType("CiscoSOAP.mod_glob").GetMethod("writeCFG")
    Sql("insert into cfg (section, keyword, cfgvalue) values ('T5', 'A', '1'), ('T5', 'A', '2'), ('T5', 'B', '3'), ('T6', 'C', '4')")
    ' Setting A must leave one row in place of the two duplicates, an empty value must delete key
    ' B and an empty keyword must delete all of section T6, which leaves only "A=x".
    Assert.True(writeCFG.Invoke(Nothing, {"T5", "A", "x"}))
    Assert.True(writeCFG.Invoke(Nothing, {"T5", "B", ""}))
    Assert.True(writeCFG.Invoke(Nothing, {"T6", "", ""}))
    Assert.Equal("A=x", Sql("select string_agg(keyword + '=' + cfgvalue, ',') from cfg where section in ('T5', 'T6')"))
  End Sub

  <Fact>
  Public Sub LookUps_AnswerFromTheRightSiteOrEmpty()
    Dim main As cls_main = Start()
    Assert.Equal("SEP0000000000A2", main.getMacByIp("127.0.1.2"))
    Assert.Equal("SEP0000000000B1", main.getMacByIp("127.0.1.3"))
    Assert.Equal("101", main.getFirstExtNumByIp("127.0.1.1"))
    Assert.Equal(sites("127.0.0.22"), main.getSttOrgIdByIp("127.0.1.3"))
    Assert.Equal("127.0.1.1", main.getIPbyMac("SEP0000000000A1"))

    ' Unknown IPs, MACs and ids give an empty string, or 0 for the site id.
    Assert.Equal("", main.getMacByIp("127.0.1.99"))
    Assert.Equal(0, main.getSttOrgIdByIp("127.0.1.99"))
    Assert.Equal("", main.getIPbyMac("SEP00000000FFFF"))
    Assert.Equal("", main.getMacById(-1))
  End Sub

  <Fact>
  Public Sub LookUpsOfAPhoneWithoutLines_LeaveTheDownloadWhole()
    Sql("insert into cfg (section, keyword, cfgvalue) values ('System', 'CPNDUpdateRichtung', '0')")
    Dim main As cls_main = Start()
    ' A3 is added after start and has no lines; it must still be found by IP and MAC without
    ' breaking the download.
    CallManager("A1", "insert into device (pkid, name, ipaddress) values ('{A3}', 'SEP0000000000A3', '127.0.1.4')")
    Assert.Equal(sites("127.0.0.21"), main.getSttOrgIdByIp("127.0.1.4"))
    Assert.Equal("127.0.1.4", main.getIPbyMac("SEP0000000000A3"))
    Group("G1")
    main.makeCPND()
    ' The lineless phone adds no event, so the result matches the three-extension download.
    Assert.Equal(3, seen.Count)
  End Sub

  <Fact>
  Public Sub ManualDownload_RaisesEachDirectoryNumberOnceWithDisplayElseLabel()
    Sql("insert into cfg (section, keyword, cfgvalue) values ('System', 'CPNDUpdateRichtung', '0')")
    Dim main As cls_main = Start()
    Group("G1")
    main.makeCPND()
    seen.Sort()
    ' 101 is raised once although two phones carry it, with its label because its display is
    ' empty. 105 and 301 raise nothing.
    Assert.Equal({"101=Room 101@" & customer & "/" & sites("127.0.0.21"), "102=Bar@" & customer & "/" & sites("127.0.0.21"),
                  "201=Suite 201@" & customer & "/" & sites("127.0.0.22")}, seen)
  End Sub

  <Fact>
  Public Sub ManualGroupWhoseNameIsPartOfAnotherStillDownloads()
    Sql("insert into cfg (section, keyword, cfgvalue) values ('System', 'CPNDUpdateRichtung', '0')")
    Dim main As cls_main = Start()
    ' G12's timer is one second older and has no cpnd rows; with G1 due, the two makeCPND calls
    ' must still give six events in all.
    Sql("insert into cfg (section, keyword, cfgvalue) values ('System', 'DataExchangeCPNDTimerG12', @p0)", Now.AddSeconds(-1).ToString("yyyyMMddHHmmss") & "|1")
    Group("G1")
    main.makeCPND()
    main.makeCPND()
    Assert.Equal(6, seen.Count)
  End Sub

  <Fact>
  Public Sub ManualUpload_RenamesTheLinesMarksTheRowAndSkipsUnchangedRows()
    Sql("insert into cfg (section, keyword, cfgvalue) values ('System', 'CPNDUpdateRichtung', '1'), ('System', 'RecCPNDAenderung', '1')")
    Dim main As cls_main = Start()
    Group("G1", "101", "201")
    main.makeCPND()
    ' The label keeps the number it shows; the display had none.
    Assert.Equal("101 Mr Smith|Mr Smith|||en|1", State("SEP0000000000A1", "101"))
    Assert.Equal("101 Mr Smith|Mr Smith|||en|1", State("SEP0000000000A2", "101"))
    Assert.Equal("|Bar|||en|1", State("SEP0000000000A1", "102"))
    ' The uploaded row is marked with its name in cpndupdate.
    Assert.Equal("Smith|", Sql("select cpndupdate from org00 where orgnum = '101'"))

    Sql("update org00 set orgnam = 'Brown' where orgnum = '201'")
    Group("G2", "101", "201")
    main.makeCPND()
    ' 101 is unchanged in G2, so A1's reset count stays at 1, while the renamed 201 is pushed and
    ' reset a second time.
    Assert.EndsWith("|1", State("SEP0000000000A1", "101"))
    Assert.Equal("201 Dr Brown|201 Dr Brown|Dr Brown||en|2", State("SEP0000000000B1", "201"))
  End Sub

  <Fact>
  Public Sub Lock_SwitchesToTheCheckoutCssResetsAndWritesTheStatus()
    Dim main As cls_main = Start()
    main.doCheckInCheckout(False)
    ' v4: the row's check-out CSS (A1 is reset for 101 and 102); v5x: the site's default, the row's language and the alerting name.
    Assert.Equal("101 Mr Guest|Mr Guest||A_Out_Row|en|2", State("SEP0000000000A1", "101"))
    Assert.Equal("201 Dr Guest|201 Dr Guest|Dr Guest|B_Locked|de|1", State("SEP0000000000B1", "201"))
    ' The lock writes "Locked" as the status message and clears statakt.
    Assert.Equal("Locked", Sql("select statmsg from org00 where orgnum = '201'"))
    Assert.Equal(False, Sql("select statakt from org00 where orgnum = '101'"))
  End Sub

  <Fact>
  Public Sub HotelRowWithNullStatus_IsLockedOnceAndLaterSitesStillRun()
    ' With statreq and statakt null, the hotel row still gets locked; the second pass must not
    ' reset A1 again, so the count stays at 2.
    Sql("update org00 set statreq = null, statakt = null, hotel = @p0 where orgnum = '101'", True)
    Dim main As cls_main = Start()
    main.doCheckInCheckout(True)
    main.doCheckInCheckout(True)
    Assert.Equal("101 Mr Guest|Mr Guest||A_Out_Row|en|2", State("SEP0000000000A1", "101"))
    Assert.Equal("201 Dr Guest|201 Dr Guest|Dr Guest|B_Locked|de|1", State("SEP0000000000B1", "201"))
    Assert.Equal(False, Sql("select statakt from org00 where orgnum = '101'"))
  End Sub

  <Fact>
  Public Sub UnknownExtension_IsSkippedAfterThreeMissesUntilRefresh()
    Dim main As cls_main = Start()
    ' Extension 105 has no phone. Four passes log three misses and then one "Ignoring"; refresh
    ' clears the count, so the fifth pass logs a fourth miss, and the row's "!" is never replaced.
    For i As Integer = 1 To 4
      main.doCheckInCheckout(False)
    Next
    main.refresh()
    main.doCheckInCheckout(False)
    WaitFor(Function() LogCount("Unable to Checkin/Checkout Extension 105") = 4)
    Assert.Equal(4, LogCount("Unable to Checkin/Checkout Extension 105"))
    Assert.Equal(1, LogCount("Ignoring Extension 105"))
    Assert.Equal("!", Sql("select statmsg from org00 where orgnum = '105'"))
  End Sub

  <Fact>
  Public Sub UpdateDevice_PushesOneExtensionsNameOrFailsForAnUnknownId()
    Dim main As cls_main = Start()
    Assert.True(main.updateDevice(ids("201")))
    Assert.Equal("201 Dr Jones|201 Dr Jones|Dr Jones||en|1", State("SEP0000000000B1", "201"))
    Assert.False(main.updateDevice(-1))
  End Sub

  <Fact>
  Public Sub UpdateDevice_ReportsAPushThatFailed()
    Dim main As cls_main = Start()
    ' Removing B1 on the call manager makes the push fail, which updateDevice must report as
    ' False.
    CallManager("B1", "delete from device where name = 'SEP0000000000B1'")
    Assert.False(main.updateDevice(ids("201")))
  End Sub

  <Fact>
  Public Sub Log_IsWrittenAndRotatedPastItsSize()
    Dim log As String = Path.Combine(root, "CCM_SOAP.log")
    Using f As FileStream = File.Create(log)
      ' One byte past 10 MiB (10 × 1024 × 1024 + 1), so the first write must rotate the file into
      ' the .1.log.gz archive.
      f.SetLength(10485761)
    End Using
    Dim main As New cls_main("127.0.0.1", "cisco_test", 1, False, root, 30, 1)
    WaitFor(Function() File.Exists(log) AndAlso ReadLog(log).Contains("CCM SOAP started"))
    Assert.True(File.Exists(Path.Combine(root, "CCM_SOAP.1.log.gz")))
    Assert.Contains("Found 1 Devices for Site", ReadLog(log))
  End Sub

  <Fact>
  Public Sub Log_WritesTheReportOfAnExceptionThatWasNeverThrown()
    Dim log As String = Path.Combine(root, "errors.log")
    Dim logger As New cls_logging(log, 1)
    ' LogError is a private instance method; the outer exception carries an inner one that was
    ' never thrown, whose description must appear as the report's second entry.
    GetType(cls_logging).GetMethod("LogError", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(logger, {New Exception("outer", New Exception("never thrown")), "Proc", False})
    WaitFor(Function() File.Exists(log) AndAlso ReadLog(log).Contains("never thrown"))
    Assert.Contains("2: Error Description: never thrown", ReadLog(log))
  End Sub
End Class
