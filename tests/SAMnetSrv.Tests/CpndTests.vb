Imports System.IO
Imports Xunit
Imports SAMnetSrv

' CPND_SetExtension and the check-in/out pending rule, called as the service's timer calls them.
Public Class CpndTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts with emptied tables, a fresh
    ''' registry folder and a new log.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub ExistingExtensionIsRenamedButCpndnupRowKeepsItsName()
        ' Globals sets what OnStart would set before the timer runs, so CPND_SetExtension runs as
        ' the timer would run it.
        Globals()
        ' Both rows on site 7 have the number 101; only 'Old' has cpndnup False, and 'Elsewhere'
        ' is on site 8.
        Dim ins As String = "INSERT INTO org00 (orgnum, orgnam, org01, cpndnup, autcod, fld_customerid) VALUES ('101', @p0, @p1, @p2, 0, @p3)"
        Sql(ins, "Old", 7, False, Customer())
        Sql(ins, "Kept", 7, True, Customer())
        Sql(ins, "Elsewhere", 8, False, Customer())
        Assert.True(modCPND_HOT.CPND_SetExtension("101", "Room 101", 7, Customer()))
        ' The row with cpndnup False is renamed and its usrnam is set, while the cpndnup row keeps
        ' its name and a null usrnam (next assert), and the site-8 row is left as it was.
        Assert.Equal("Room 101|CPND Abgleich", Sql("SELECT orgnam + '|' + usrnam FROM org00 WHERE orgnam <> 'Kept' AND org01 = 7"))
        Assert.Equal(1, Sql("SELECT count(*) FROM org00 WHERE orgnam = 'Kept' AND usrnam IS NULL"))
        Assert.Equal(1, Sql("SELECT count(*) FROM org00 WHERE orgnam = 'Elsewhere'"))
    End Sub

    ' A name longer than orgnam is cut to it when the extension is renamed, as when it was created.
    <Fact>
    Public Sub ExistingExtensionIsRenamedWithALongNameCutToItsColumn()
        Globals()
        ' 60 characters. The rename passes 61 ("x" plus 60), and the stored name is "x" plus 49
        ' n's, 50 in all, the same length that creation cuts to.
        Dim name As String = New String("n"c, 60)
        Assert.True(modCPND_HOT.CPND_SetExtension("101", name, 7, Customer()))
        Assert.True(modCPND_HOT.CPND_SetExtension("101", "x" & name, 7, Customer()))
        Assert.Equal("x" & name.Substring(0, 49), Sql("SELECT orgnam FROM org00"))
    End Sub

    <Theory>
    <InlineData("0", "True|1234.50")>
    <InlineData("1", "False|")>
    Public Sub NewExtensionGetsTheCustomersDefaults(ByVal hotelCheckInOut As String, ByVal statreqAndLimit As String)
        ' The profile stand-in answers "," and ".": the default factor "0,07674" and the limit "1.234,5" become 0.07674 and 1234.5.
        Dim ini As String = Path.Combine(Dir, "win.ini")
        File.WriteAllLines(ini, {"[intl]", "sDecimal=,", "sThousand=."})
        ' Reset clears this variable again, so only this test sees the profile.
        Environment.SetEnvironmentVariable("SAMNET_WIN_INI", ini)
        Sql("INSERT INTO org02 (orgnum) VALUES ('floor 2')")
        Dim c As Integer = Customer()
        ' With "0" the row gets statreq True and the limit 1234.50. With "1" it gets statreq False
        ' and an empty limit.
        Cfg("def_HotelCheckInOut", hotelCheckInOut, c)
        Cfg("def_HotelLimit", "1.234,5", c)
        Cfg("def_feld1", "first field", c)
        Cfg("def_org2", Sql("SELECT id FROM org02").ToString(), c)
        ' Reset emptied org03, so the id 99999 names no row and org03 stays null, which Row shows
        ' as empty.
        Cfg("def_org3", "99999", c)
        Globals()
        ' A 25-digit number and a 60-character name are cut to 20 and 50 characters.
        Dim num As String = New String("5"c, 25), name As String = New String("n"c, 60)
        ' No customer is passed here, yet the expected row carries c as fld_customerid.
        Assert.True(modCPND_HOT.CPND_SetExtension(num, name, 7))
        Dim org02 As Integer = Sql("SELECT id FROM org02")
        Assert.Equal(String.Join("|", num.Substring(0, 20), name.Substring(0, 50), "first field", 7, org02, "", True, False, statreqAndLimit, 0.07674D, c),
                     Row("SELECT orgnum, orgnam, orgfeld00, org01, org02, org03, statakt, autcod, statreq, nstlimit, charge, fld_customerid FROM org00"))
    End Sub

    ' With the timeout that the service's timer passes.
    <Fact>
    Public Sub CheckInOutIsPendingOnlyWhileTheNewestEntryIsYoungerThanTheTimeout()
        Globals()
        ' Reads the private CheckinOutTimeout of a new Service, so the test uses the same value
        ' the timer passes.
        Dim timeout As Long = GetType(Service).GetField("CheckinOutTimeout", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(New Service())
        Assert.False(modCPND_HOT.checkCheckinOut_Pending(timeout))
        ' An entry 100 s older than the timeout is not pending.
        Cfg("CHECKINOUT_PROCESSING_1", evtanexDB.DateToSQL(Now.AddSeconds(-timeout - 100)))
        Assert.False(modCPND_HOT.checkCheckinOut_Pending(timeout))
        ' A second entry at half the timeout makes it pending, even though the older one has
        ' expired.
        Cfg("CHECKINOUT_PROCESSING_2", evtanexDB.DateToSQL(Now.AddSeconds(-timeout \ 2)))
        Assert.True(modCPND_HOT.checkCheckinOut_Pending(timeout))
    End Sub
End Class
