' Keeps a cached list of phone devices for each site and pushes database changes out to those
' devices, reading site, configuration and extension rows through the shared ADO connection CDB.
' The constructor opens that connection, loads the schedule settings and the site array m_site,
' and then builds each site's device list through refresh. Every public method returns early while
' m_hasCCMSites is False. makeCPND and doCheckInCheckout are meant to be called again and again:
' each pulls pending org00 rows, finds the devices that carry the extension through the site's
' DeviceList, calls change_CCMDevice and writes status columns back so the rows drop out of the
' next query. The lookup helpers search the cached lists of all sites by IP, device or org00 id.
Imports ADODB

Public Class cls_main
    Private Const Password_Default As String = "YOUR_DB_PASSWORD"

    ''' <summary>
    ''' Holds one entry per qualifying STT row, built by fill_ccmsites. DeviceList stays Nothing
    ''' until refresh creates it.
    ''' </summary>
    Private Structure CCM_SITE
        Dim ORGID As Integer
        Dim STTID As Integer
        Dim serveradr As String
        Dim user As String
        Dim passwd As String
        Dim DeviceList As CiscoDeviceList
        ''' <summary>
        ''' Maps orgnum to the number of times doCheckInCheckout found that extension missing from
        ''' the device list. refresh clears it.
        ''' </summary>
        Dim CheckinCheckoutIgnoreList As Hashtable
        Dim DefaultCheckinCSS As String
        Dim DefaultCheckOutCSS As String
    End Structure

    ''' <summary>
    ''' Holds the schedule settings from get_configvalues. HourlyDone and DailyDone keep their
    ''' values between makeCPND calls, so a scheduled run fires only once per time window.
    ''' </summary>
    Private Structure CPND_CONFIG
        Dim Interval As Integer
        Dim Direction As Integer
        Dim LastUpdateTime As Date
        Dim HourlyDone As Boolean
        Dim DailyDone As Boolean
        Dim TimeSTAMP As Date
        Dim ChangedOnly As Boolean
    End Structure

    Private m_SiteTable As Integer
    Private m_site() As CCM_SITE
    Private m_hasCCMSites As Boolean
    Private m_waitTimeDevice As Integer
    Private CPNDCONF As CPND_CONFIG
    ''' <summary>
    ''' Raised once per extension during a CPND download, passing the site's ORGID as STTORGID.
    ''' </summary>
    Public Event checkExtension(ByVal directoryNumber As String, ByVal extensionName As String, ByVal customerId As Integer, ByVal STTORGID As Integer, ByRef success As Boolean)
    Public Event CPNDUpdateSitefinished()

#Region "constructor / destructor / init"
    Public Sub New(ByVal dbServerName As String, ByVal dbDatabaseName As String, ByVal SiteTable As Integer, ByVal DebugLogging As Boolean, ByVal LogPath As String, ByVal waitTimeDevice As Integer)
        ' Chains to the full constructor with a MaxLogSize of 10.
        Me.New(dbServerName, dbDatabaseName, SiteTable, DebugLogging, LogPath, waitTimeDevice, 10)
    End Sub

    Public Sub New(ByVal dbServerName As String, ByVal dbDatabaseName As String, ByVal SiteTable As Integer, ByVal DebugLogging As Boolean, ByVal LogPath As String, ByVal waitTimeDevice As Integer, ByVal MaxLogSize As Integer)

        ' Logging is set up first so that failures in the later steps can be written to the log.
        gisDebug = DebugLogging
        init_logging(LogPath, MaxLogSize)

        m_SiteTable = SiteTable
        m_waitTimeDevice = waitTimeDevice

        ' connect CDB
        Dim CdbConnstring = "Provider=SQLOLEDB.1;Persist Security Info=False;User ID=evtanex;Password='" & Password_Default & "';Initial Catalog=" & dbDatabaseName & ";Data Source=" & dbServerName
        CDB_Connstring = CdbConnstring

        ' Open is not inside a Try, so a connection failure propagates out of the constructor.
        CDB = New Global.ADODB.Connection
        CDB.ConnectionString = CdbConnstring
        CDB.Open()

        ' The order matters: refresh walks m_site and does nothing until fill_ccmsites has set
        ' m_hasCCMSites. The return value of GetCPNDcfgList is discarded here.
        get_configvalues()
        fill_ccmsites()
        GetCPNDcfgList()
        refresh()

        Log.LogMsg("CCM SOAP started. Debug:" & gisDebug & " CheckinWaitTime:" & m_waitTimeDevice)
    End Sub

#End Region

#Region "functions"

    ''' <summary>
    ''' Eine Telefonliste auffrischen oder aufbauen
    ''' </summary>
    Public Sub refresh()
        Try
            If Not m_hasCCMSites Then Exit Sub

            For i As Integer = 0 To m_site.GetUpperBound(0)
                Try
                    With m_site(i)
                        ' Clearing the counters gives extensions that doCheckInCheckout skipped
                        ' after three misses another chance after every refresh.
                        .CheckinCheckoutIgnoreList.Clear()
                        ' A site's device list is created and init'ed only on the first call.
                        ' Later calls only refresh the existing list.
                        If .DeviceList Is Nothing Then
                            .DeviceList = init_ccmdevice(m_site(i))
                            .DeviceList.init()
                        End If

                        .DeviceList.refresh()

                        Dim LogMessage As String = "Found %DEVICECOUNT Devices for Site %SITE"
                        LogMessage = LogMessage.Replace("%DEVICECOUNT", .DeviceList.DeviceCount)
                        LogMessage = LogMessage.Replace("%SITE", m_site(i).STTID)
                        Log.LogMsg(LogMessage)
                    End With
                Catch ex As Exception
                    ' Each site's errors are caught separately, so one unreachable server does not
                    ' stop the refresh of the remaining sites.
                    Log.LogError(ex, "refresh Site" & m_site(i).serveradr)
                End Try
            Next
        Catch ex As Exception
            Log.LogError(ex, "cls_main::refresh")
        End Try
    End Sub

    Public Function getMacByIp(ByVal ip As String) As String
        Try
            If Not m_hasCCMSites Then Return String.Empty

            ' getDeviceByIp fills ret ByRef. The first site with a match wins.
            Dim ret As New CiscoDeviceList.Device
            For Each site As CCM_SITE In m_site
                If site.DeviceList.getDeviceByIp(ip, ret) Then
                    Return ret.macAddress
                End If
            Next
            Return String.Empty
        Catch ex As Exception
            Log.LogError(ex, "cls_main::getMacByIP")
            Return String.Empty
        End Try
    End Function

    Public Function getIPbyMac(ByVal Mac As String) As String
        Try
            If Not m_hasCCMSites Then Return String.Empty

            Dim ret As New CiscoDeviceList.Device
            For Each site As CCM_SITE In m_site
                If site.DeviceList.getDeviceIPFromDevice(Mac, ret) Then
                    Return ret.ipAddress
                End If
            Next
            Return String.Empty
        Catch ex As Exception
            Log.LogError(ex, "cls_main::getIPbyMac")
            Return String.Empty
        End Try
    End Function

    Public Function getFirstExtNumByIp(ByVal ip As String) As String
        Try
            If Not m_hasCCMSites Then Return String.Empty

            ' Returns only the first extension of the first matching device. If that device has no
            ' extensions, the search goes on with the later sites.
            Dim ret As New CiscoDeviceList.Device
            For Each site As CCM_SITE In m_site
                If site.DeviceList.getDeviceByIp(ip, ret) Then
                    If Not (ret.extensions Is Nothing) Then
                        Return ret.extensions(0).directoryNumber
                    End If
                End If
            Next
            Return String.Empty
        Catch ex As Exception
            Log.LogError(ex, "cls_main::getFirstExtNumByIp")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' A result of 0 covers three cases: no sites, no matching device, or an error.
    ''' </summary>
    Public Function getSttOrgIdByIp(ByVal ip As String) As Integer
        Try
            If Not m_hasCCMSites Then Return 0

            Dim ret As New CiscoDeviceList.Device
            For Each site As CCM_SITE In m_site
                If site.DeviceList.getDeviceByIp(ip, ret) Then
                    Return site.ORGID
                End If
            Next
            Return 0
        Catch ex As Exception
            Log.LogError(ex, "cls_main::getSTTOrgIDBYIP")
            Return 0
        End Try
    End Function

    Public Sub makeCPND()
        Dim currentStep As String = String.Empty
        Try
            If Not m_hasCCMSites Then Exit Sub

            Dim CheckUpdate As Boolean = False
            Dim CheckManuellUpdate As Boolean = False

            currentStep = "GetCPNDCfgLIst"
            ' A non-empty result marks a manual request. It bypasses the schedule and is kept in
            ' CPNDListMerker for get_CPNDList.
            CPNDListMerker = GetCPNDcfgList()
            If Len(CPNDListMerker) <> 0 Then
                Log.LogMsg("Starte händischen CPND Abgleich")
                CheckUpdate = True
                CheckManuellUpdate = True
            End If

            ' CPND Intervall Abfrage
            If CheckUpdate = False Then
                ' Interval 1 fires on the first call during minute 0 of each hour. For example, a
                ' call at 10:00 runs the sync and sets HourlyDone, further calls at 10:00 skip it,
                ' and a call at 10:01 resets the flag. If no call lands in minute 0, that hour is
                ' missed. Interval 0 and any other value never trigger a run.
                Select Case CPNDCONF.Interval
                    Case 1 ' jede Stunde
                        If Now.Minute = 0 Then
                            If CPNDCONF.HourlyDone = True Then Exit Select
                            Log.LogMsg("Starte stündlichen CPND Abgleich")
                            CheckUpdate = True
                            CPNDCONF.HourlyDone = True
                        Else
                            CPNDCONF.HourlyDone = False
                        End If
                    Case 2 ' täglich
                        ' Only the hour of CPNDZeit is compared. With "06:30" the run fires on the
                        ' first call between 06:00 and 06:59, and DailyDone resets on the first
                        ' call outside that hour.
                        If Now.Hour = CPNDCONF.TimeSTAMP.Hour Then
                            If CPNDCONF.DailyDone = False Then
                                Log.LogMsg("Starte täglichen CPND Abgleich")
                                CheckUpdate = True
                                CPNDCONF.DailyDone = True
                            End If
                        Else
                            CPNDCONF.DailyDone = False
                        End If

                End Select
            End If

            If CheckUpdate Then
                For i As Integer = 0 To m_site.Length - 1

                    ' Direction 0 hands each extension from the device list to the checkExtension
                    ' handlers. Direction 1 writes names from the database to the devices. Any
                    ' other value does nothing.
                    Select Case CPNDCONF.Direction
                        Case 0 ' Download von CUCM in Jalnelia

                            Dim colElement As New ArrayList
                            currentStep = "CPND Download - Get Extensions-List"
                            ' A site whose extension list cannot be read is skipped, and
                            ' CPNDUpdateSitefinished is not raised for it.
                            If Not m_site(i).DeviceList.getCPNDDownloadExtensions(colElement) Then Continue For

                            Log.LogMsg("Start CPND Download for Site " & m_site(i).ORGID)

                            ' Kommando CheckExtensionAdd
                            If colElement.Count > 0 Then
                                currentStep = "CPND Download - Get through list and check Extensions"
                                Dim ExtElement As CiscoDeviceList.CPNDDownloadExtension
                                For Each item In colElement
                                    ExtElement = CType(item, CiscoDeviceList.CPNDDownloadExtension)
                                    Dim success As Boolean
                                    RaiseEvent checkExtension(ExtElement.Extnum, ExtElement.ExtName, ExtElement.MandantenID, m_site(i).ORGID, success)
                                Next
                            End If

                            Log.LogMsg("Finished CPND Download for Site " & m_site(i).ORGID)

                            RaiseEvent CPNDUpdateSitefinished()

                        Case 1 ' Upload von Jalnelia zum CUCM
                            Dim Rst_Extension As ADODB.Recordset
                            Dim Device As CiscoDeviceList.Device
                            Dim extIndex As Integer
                            Dim ChangeSuccess As Boolean
                            Dim deviceNames() As String

                            currentStep = "CPND Upload - Get Extension-List"
                            ' The manual flag lets the query restrict itself to the requested CPND
                            ' group.
                            Rst_Extension = get_CPNDList(m_site(i), CheckManuellUpdate)
                            If Rst_Extension IsNot Nothing AndAlso Rst_Extension.RecordCount <> 0 Then

                                While Rst_Extension.EOF = False
                                    Log.LogMsg("Start CPND Upload for Site " & m_site(i).ORGID)

                                    ' Kommando AddCPND
                                    ChangeSuccess = False

                                    'Create Update entry
                                    currentStep = "CPND Upload - Get Device-Names"
                                    ' item returns device names joined by "|". An empty string
                                    ' splits into a single empty entry, which the next check
                                    ' treats as an unknown extension.
                                    deviceNames = m_site(i).DeviceList.item(CStr(Rst_Extension.Fields("orgnum").Value)).Split("|")
                                    If (deviceNames(0).Equals(String.Empty)) Then
                                        Log.LogMsg("Unable to make CPND-Upload for Extension: " & Rst_Extension.Fields("orgnum").Value & " - Extension not present in DeviceList")
                                        ' The jump skips Update, so the row stays unchanged and is
                                        ' selected again on the next run.
                                        GoTo NextExtension
                                    End If

                                    ' go through all devices and update the entry
                                    currentStep = "go through all devices and update the entry"
                                    ' An extension can sit on several devices. ChangeSuccess
                                    ' becomes True if at least one change succeeds.
                                    For Each device_name As String In deviceNames
                                        Device = m_site(i).DeviceList.getDevice(device_name)
                                        If Device.ContainsExtension(Rst_Extension.Fields("orgnum").Value, extIndex) Then
                                            Log.LogMsg("Start CPND Upload for Extension " & Rst_Extension.Fields("orgnum").Value & " on Device " & device_name)

                                            'update device ...
                                            currentStep = "Update Device"
                                            If (m_site(i).DeviceList.change_CCMDevice(Device, Rst_Extension.Fields("orgnum").Value, extIndex, CiscoDeviceList.EnumUpdateType.adTypeCPND)) Then
                                                ChangeSuccess = True
                                            End If
                                        End If
                                    Next

                                    ' Update CPND-Update Field if successful
                                    ' im dieses Feld die Bearbeitung nicht 2x durchführt
                                    If ChangeSuccess Then
                                        Log.LogMsg("CPND Upload successfull for Extension " & Rst_Extension.Fields("orgnum").Value)

                                        Dim UpdateString As String
                                        currentStep = "CPNDSuccess - Generate UpdateValue"
                                        ' The stored value has the same form that get_CPNDList
                                        ' compares when ChangedOnly is set. For example,
                                        ' "Reception|Desk 1" means the row is not sent again until
                                        ' either name changes.
                                        UpdateString = not_null(Rst_Extension.Fields("OrgNam").Value, "") & "|" & not_null(Rst_Extension.Fields("cpndname").Value, "")

                                        currentStep = "CPNDSuccess - Update CPNDUPDATE-Field"
                                        Rst_Extension.Fields("cpndupdate").Value = UpdateString
                                        Rst_Extension.Update()
                                    Else
                                        Log.LogMsg("CPND Upload failed for Extension " & Rst_Extension.Fields("orgnum").Value)
                                    End If

NextExtension:
                                    Rst_Extension.MoveNext()
                                End While
                            End If
                            DbCloseRecordset(Rst_Extension)
                    End Select
                Next
            End If
        Catch ex As Exception
            ' currentStep records the stage that failed. A single exception ends the run for all
            ' remaining sites.
            Log.LogError(ex, "cls_main::MakeCPND Step:" & currentStep, True)
        End Try
    End Sub

    Public Sub doCheckInCheckout(ByVal isHotLiz As Boolean)
        Try
            If Not m_hasCCMSites Then Exit Sub

            If gisDebug Then Log.LogMsg("Starting Checkin/Checkout - Sequence")

            Dim Device As CiscoDeviceList.Device
            Dim enabled As Boolean
            Dim Rst_Checkin As ADODB.Recordset
            Dim extIndex As Integer
            Dim deviceNames() As String
            Dim orgnum As String
            Dim SkipMe As Boolean
            For i As Integer = 0 To m_site.Length - 1

                If gisDebug Then Log.LogMsg("Trying to get Extensions for Checkin/Checkout for SITE " & m_site(i).STTID)
                ' The recordset is editable so status fields can be written back. It is Nothing
                ' when the query fails.
                Rst_Checkin = get_CheckinCheckoutList(m_site(i), isHotLiz)
                If Rst_Checkin IsNot Nothing AndAlso Rst_Checkin.RecordCount <> 0 Then

                    If gisDebug Then Log.LogMsg("Found " & Rst_Checkin.RecordCount & " Extensions for Checkin/Checkout for SITE " & m_site(i).STTID)
                    While Rst_Checkin.EOF = False
                        ' sleep because of Performance-Loss
                        Threading.Thread.Sleep(m_waitTimeDevice)
                        orgnum = CStr(Rst_Checkin.Fields("orgnum").Value)
                        ' An extension that was missing from the device list on three passes has a
                        ' count of 3. It is skipped until the next refresh clears the counters.
                        If (m_site(i).CheckinCheckoutIgnoreList.ContainsKey(orgnum)) Then
                            If Val(m_site(i).CheckinCheckoutIgnoreList.Item(orgnum)) >= 3 Then
                                If gisDebug Then Log.LogMsg("Ignoring Extension " & orgnum & ". Not in Device-List")
                                SkipMe = True
                            End If
                        End If

                        If SkipMe = False Then

                            deviceNames = m_site(i).DeviceList.item(orgnum).Split("|")
                            If (deviceNames(0).Equals(String.Empty)) Then
                                ' Counts the miss. The jump passes over Update, so the row stays
                                ' pending.
                                m_site(i).CheckinCheckoutIgnoreList.Item(orgnum) += 1
                                Log.LogMsg("Unable to Checkin/Checkout Extension " & orgnum & ": not in Device-List")
                                GoTo NextExtension
                            End If

                            ' go through all devices and update the entry
                            For Each device_name As String In deviceNames
                                Device = m_site(i).DeviceList.getDevice(device_name)
                                If Device.ContainsExtension(Rst_Checkin.Fields("orgnum").Value, extIndex) Then
                                    ' A null statreq becomes 0, giving False. Any nonzero value
                                    ' gives True.
                                    enabled = CBool(not_null(Rst_Checkin.Fields("statreq").Value, 0))
                                    Log.LogMsg("Starting Checkin/Checkout of Extension " & Rst_Checkin.Fields("orgnum").Value)

                                    ' Passes the site's default check-in and check-out CSS names
                                    ' loaded in fill_ccmsites.
                                    If m_site(i).DeviceList.change_CCMDevice(Device, Rst_Checkin.Fields("orgnum").Value, extIndex, CiscoDeviceList.EnumUpdateType.adTypeCheckInOut, m_site(i).DefaultCheckinCSS, m_site(i).DefaultCheckOutCSS, enabled) Then
                                        Log.LogMsg("Checkin/Checkout successfully of Extension " & Rst_Checkin.Fields("orgnum").Value)
                                        Rst_Checkin.Fields("cpndupdate").Value = not_null(Rst_Checkin.Fields("OrgNam").Value, "") & "|" & not_null(Rst_Checkin.Fields("cpndname").Value, "")

                                        If enabled Then
                                            Rst_Checkin.Fields("statmsg").Value = "Unlocked"
                                        Else
                                            Rst_Checkin.Fields("statmsg").Value = "Locked"
                                        End If

                                        ' Once statakt equals statreq (a null statreq counts as 0),
                                        ' the row no longer matches get_CheckinCheckoutList.
                                        Rst_Checkin.Fields("statakt").Value = enabled
                                    Else
                                        Log.LogMsg("Checkin/Checkout failed of Extension " & Rst_Checkin.Fields("orgnum").Value)
                                        Rst_Checkin.Fields("statmsg").Value = "Error"
                                    End If
                                End If
                            Next
                            ' Update runs once per row, after all devices have been handled, even
                            ' when no device contained the extension.
                            Rst_Checkin.Update()
                        End If
NextExtension:
                        Rst_Checkin.MoveNext()
                        ' SkipMe is reset after each row, so a skip applies only to that
                        ' extension.
                        SkipMe = False
                    End While

                    ' Raised once for each site that had pending rows.
                    RaiseEvent CPNDUpdateSitefinished()
                End If
                DbCloseRecordset(Rst_Checkin)
            Next

            If gisDebug Then Log.LogMsg("Checkin/Checkout - Sequence Finished")
        Catch ex As Exception
            Log.LogError(ex, "cls_main::doCheckInCheckout")
        End Try
    End Sub

#End Region

#Region "Private functions"
    Private Function get_CheckinCheckoutList(ByVal site As CCM_SITE, ByVal isHotLiz As Boolean) As ADODB.Recordset
        Dim Recordset As New Recordset
        Dim SQL As String
        Dim siteString As String
        Try
            ' The site column and table name are built from m_SiteTable. For example, 3 gives
            ' "ORG03".
            siteString = "ORG" & m_SiteTable.ToString("00")

            'Get Checkin/Checkout
            SQL = "SELECT ORG00.* FROM ORG00" & vbNewLine
            ' The joins link an org00 row to its site-table row and then to STT by ORGID, which
            ' limits the result to extensions of the given STTID.
            SQL += "INNER JOIN " & siteString & " ON ORG00." & siteString & "=" & siteString & ".ID" & vbNewLine
            SQL += "INNER JOIN STT ON " & siteString & ".ID=STT.ORGID" & vbNewLine

            ' SITE
            SQL += "WHERE STT.STTID =" & site.STTID

            ' Requestchange
            If isHotLiz Then
                ' A null statreq counts as 0 and a null statakt counts as 1. A row with both null
                ' is selected, while statreq 1 with a null statakt is not. Hotel mode also accepts
                ' rows with a nonzero hotel flag even when statmsg does not start with "!".
                SQL += " and (isnull(statreq,0) <> isnull(statakt,1) and (isnull(hotel,0) != 0 or left(statmsg,1)='!'))"
            Else
                SQL += " and isnull(statreq,0) <> isnull(statakt,1) and left(statmsg,1)='!'"
            End If

            ' A keyset cursor with optimistic locking gives the real RecordCount that callers
            ' test, and lets field writes be saved with Update.
            Recordset.Open(SQL, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            Return Recordset
        Catch ex As Exception
            Log.LogError(ex, "cls_main::get_CheckinCheckoutList")
            ' On failure the connection is reset through reconnect and Nothing is returned.
            ' Callers test for Nothing.
            reconnect()
            Return Nothing
        End Try
    End Function

    Private Function get_CPNDList(ByVal site As CCM_SITE, ByVal isManuellCPND As Boolean) As ADODB.Recordset
        Dim Recordset As New Recordset
        Dim SQL As String
        Dim siteString As String

        Dim ManuellCPNDList As Boolean

        Try
            siteString = "ORG" & m_SiteTable.ToString("00")

            ' Manuell
            If isManuellCPND Then ManuellCPNDList = GetCPNDGroupState(CPNDListMerker)

            If Not ManuellCPNDList Then
                SQL = "select org00.id,org00.orgnum,org00.orgnam, org00.cpndupdate,org00.cpndname from org00" & vbNewLine
                SQL += "inner join stt on stt.orgid=org00." & siteString & vbNewLine
                SQL += "where stt.rectel='CISCO' and autcod<>1 and isnull(cpndnup,0)=0 and STT.STTID =" & site.STTID & vbNewLine
            Else
                ' Rows come from the cpnd table, which links org00 ids to a cpndgroup.
                SQL = "select org00.id,org00.orgnum,org00.orgnam,org00.cpndupdate,org00.cpndname from cpnd left join org00 on cpndorgid=org00.id" & vbNewLine
                SQL += "inner join stt on stt.orgid=org00." & siteString & vbNewLine
                SQL += "where stt.rectel='CISCO' and autcod<>1 and isnull(cpndnup,0)=0 and STT.STTID =" & site.STTID & vbNewLine
                ' Single quotes are doubled so the group name stays inside the SQL string literal.
                SQL += "AND cpndgroup=" & "'" & Replace(CPNDListMerker, "'", "''") & "'" & vbNewLine
            End If

            ' For example, with orgnam "Reception" and a null cpndname, the row is selected unless
            ' cpndupdate is exactly "Reception|".
            If CPNDCONF.ChangedOnly Then
                SQL += " and (cpndupdate is null or cpndupdate <> isnull(orgnam,'') + '|' + isnull(cpndname,''))" & vbNewLine
            End If

            Recordset.Open(SQL, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            Return Recordset
        Catch ex As Exception
            Log.LogError(ex, "cls_main::get_CPNDList")
            reconnect()
            Return Nothing
        End Try
    End Function

    Private Function init_ccmdevice(ByVal site As CCM_SITE) As CiscoDeviceList
        Dim cfg As New CiscoDeviceList.DeviceListConfig
        With site
            cfg.cucm = .serveradr
            cfg.user = .user
            cfg.pass = .passwd
            cfg.STTORGID = .ORGID
        End With

        cfg.SITETABLE = m_SiteTable
        ' The customer id comes from get_defaultMandantID and is the same for every site.
        cfg.CustomerID = get_defaultMandantID()

        Return New CiscoDeviceList(cfg)
    End Function

    Private Sub get_configvalues()
        CPNDCONF = New CPND_CONFIG
        ' Val turns unreadable text into 0, which switches scheduled runs off.
        CPNDCONF.Interval = Val(readCFG("System", "CPNDIntervall", 0)) '0=AUS; 1=Stündlch; 2=Täglich
        CPNDCONF.HourlyDone = False
        CPNDCONF.DailyDone = False
        CPNDCONF.LastUpdateTime = Nothing
        ' The CPNDZeit text is converted implicitly to a Date. Later code uses only its hour.
        CPNDCONF.TimeSTAMP = readCFG("System", "CPNDZeit", "00:00")
        CPNDCONF.ChangedOnly = CBool(Val(readCFG("System", "RecCPNDAenderung", 0))) 'Only Changed Fields
        CPNDCONF.Direction = Val(readCFG("System", "CPNDUpdateRichtung", 0)) '0=download, 1=Upload
    End Sub

    Private Sub fill_ccmsites()
        Dim Rst_Site As New Recordset
        Dim RstCSS As ADODB.Recordset
        Dim SQL As String
        Dim SQLCSS As String
        Dim Merker As Integer = 0

        Try
            ' A site qualifies only through its rectel value and a nonzero CPNDComTcpip.
            SQL = "SELECT * FROM STT WHERE rectel='CISCO"
            SQL += "' and isnull(CPNDComTcpip,0) <> 0"
            Rst_Site.Open(SQL, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockReadOnly)

            If Not Rst_Site.EOF Then
                ' The array is sized from RecordCount, which the keyset cursor reports. Merker
                ' indexes the next slot.
                ReDim m_site(Rst_Site.RecordCount - 1)
                While Rst_Site.EOF = False
                    With m_site(Merker)
                        .STTID = not_null(Rst_Site.Fields("STTID").Value, 0)
                        .ORGID = not_null(Rst_Site.Fields("ORGID").Value, 0)
                        .serveradr = not_null(Rst_Site.Fields("CPNDTcpipAdr").Value, "")
                        .user = not_null(Rst_Site.Fields("CPNDTcpipUsr").Value, "")
                        .passwd = not_null(Rst_Site.Fields("CPNDTcpipPwd").Value, "")
                        ' The stored password passes through MakeScrambleUnDo before it is used.
                        .passwd = MakeScrambleUnDo(.passwd)
                        .DefaultCheckinCSS = String.Empty
                        .DefaultCheckOutCSS = String.Empty
                        .CheckinCheckoutIgnoreList = New Hashtable()

                        ' When several CSS rows are flagged, the last one read wins for each
                        ' default. A single row can set both defaults.
                        SQLCSS = "SELECT cssname,isdefaultcheckin,isdefaultcheckout from css where sttid =" & m_site(Merker).STTID
                        SQLCSS += " and (isnull(isdefaultcheckin,0) = 1 or isnull(isdefaultcheckout,0) = 1)"
                        RstCSS = New Recordset
                        RstCSS.Open(SQLCSS, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockReadOnly)
                        If Not RstCSS.EOF Then
                            While RstCSS.EOF = False
                                If not_null(RstCSS.Fields("isdefaultcheckin").Value, 0) <> 0 Then .DefaultCheckinCSS = not_null(RstCSS.Fields("cssname").Value, "")
                                If not_null(RstCSS.Fields("isdefaultcheckout").Value, 0) <> 0 Then .DefaultCheckOutCSS = not_null(RstCSS.Fields("cssname").Value, "")
                                RstCSS.MoveNext()
                            End While
                        End If
                        DbCloseRecordset(RstCSS)

                    End With

                    Rst_Site.MoveNext()
                    Merker += 1
                End While

                Log.LogMsg("Anzahl CCM-Standorte:" & m_site.GetLength(0))
                m_hasCCMSites = True

            Else
                Log.LogMsg("Keine CCM-Standorte gefunden")
                m_hasCCMSites = False
            End If
        Catch ex As Exception
            ' An exception leaves m_hasCCMSites as it was, which is still False on the first load.
            Log.LogError(ex, "cls_main::fill_ccmsites")
            reconnect()
        Finally
            DbCloseRecordset(Rst_Site)
        End Try
    End Sub
#End Region

    Public Function updateDevice(ByVal org00Id As Integer) As Boolean
        Dim Rst As New ADODB.Recordset
        Try
            Dim orgnumId As String
            Dim orgSiteId As Integer

            Try
                If Not m_hasCCMSites Then Return False

                Dim siteString As String = "ORG" & m_SiteTable.ToString("00")
                ' isnull turns a missing orgnum into "0" and a missing site into 0. The site value
                ' is matched against the ORGID of the cached sites.
                Rst.Open("SELECT isnull(orgnum,0) as orgnum, isnull(" & siteString & ",0) as siteId FROM org00 where id=" & org00Id, CDB, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
                If Not Rst.EOF Then
                    orgnumId = CStr(Rst.Fields("orgnum").Value)
                    orgSiteId = CInt(Rst.Fields("siteId").Value)
                Else
                    DbCloseRecordset(Rst)
                    ' This Throw lands in the inner Catch, which logs it, resets the connection
                    ' through reconnect and returns False.
                    Throw New Exception(("entry with org00Id=" & org00Id & " not found"))
                End If
                DbCloseRecordset(Rst)
                'find the CUCM by orgSiteId
                Dim site As CCM_SITE
                ' The first site whose ORGID matches handles the update. If no site matches, the
                ' function returns False.
                For Each site In m_site
                    If site.ORGID = orgSiteId Then
                        If gisDebug Then Log.LogMsg("Hole Devices für Nebenstelle " & orgnumId & " Standort:" & orgSiteId)

                        Dim Device As CiscoDeviceList.Device
                        Dim extIndex As Integer
                        Dim deviceNames() As String
                        Dim changed As Boolean = True
                        deviceNames = site.DeviceList.item(orgnumId).Split("|")
                        'go through all devices having this extension and update it
                        For Each device_name As String In deviceNames
                            Device = site.DeviceList.getDevice(device_name)
                            If (Device.ContainsExtension(orgnumId, extIndex)) Then
                                If Not site.DeviceList.change_CCMDevice(Device, orgnumId, extIndex, CiscoDeviceList.EnumUpdateType.adTypeCPND) Then changed = False
                            End If
                        Next
                        ' Once the site is found, returns False only when the change of one of its
                        ' devices failed.
                        Return changed
                    End If
                Next
                Return False
            Catch ex As Exception
                Log.LogError(ex, "cls_main::UpdateDevice")
                reconnect()
                Return False
            End Try

        Finally
        End Try
    End Function

    Public Function getMacById(ByVal org00Id As Integer) As String
        Dim Rst As New ADODB.Recordset
        Try
            Try
                If Not m_hasCCMSites Then Return String.Empty

                Dim orgnumId As String
                Dim orgSiteId As Integer
                Dim siteString As String = "ORG" & m_SiteTable.ToString("00")
                ' Uses the same org00 lookup as updateDevice. Rst is closed in the outer Finally
                ' on every path, including early returns.
                Rst.Open("SELECT isnull(orgnum,0) as orgnum, isnull(" & siteString & ",0) as siteId FROM org00 where id=" & org00Id, CDB, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
                If Not Rst.EOF Then
                    orgnumId = CStr(Rst.Fields("orgnum").Value)
                    orgSiteId = CInt(Rst.Fields("siteId").Value)
                Else
                    Throw New Exception(("entry with org00Id=" & org00Id & " not found"))
                End If
                'find the CUCM by orgSiteId
                Dim site As CCM_SITE
                For Each site In m_site
                    If (site.ORGID = orgSiteId) Then
                        ' Returns the whole "|"-joined string from item without splitting it, so
                        ' several devices come back as one string.
                        Dim macList As String = site.DeviceList.item(orgnumId)
                        If (Not macList Is Nothing) AndAlso (macList.Length > 0) Then
                            Return macList
                        End If
                    End If
                Next
                Return String.Empty
            Catch ex As Exception
                Log.LogError(ex, "cls_main::getMacByID")
                Return String.Empty
            End Try
        Finally
            DbCloseRecordset(Rst)
        End Try
    End Function
End Class
