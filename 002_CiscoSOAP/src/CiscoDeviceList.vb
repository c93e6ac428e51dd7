' Keeps an in-memory table of call manager phones and their lines, read over SOAP, and rewrites
' the label, display, alerting name, calling search space and language of one line for a given
' number. init must run first: it probes the server, picks one of three endpoint layouts and
' creates the soap (AXL) and ris (real-time) requests that every other call uses. refresh fills
' the device table, keyed by device name, and a map from directory number to device names; lookups
' read these under two separate locks. change_CCMDevice merges a getPhone answer with an ORG00 row
' from the local database, sends updatePhone, and then runs the follow-up SQL updates and a reset.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Friend Class CiscoDeviceList

  ''' <summary>
  ''' Connection and selection settings. cucm is the host name placed into every URL, SITETABLE
  ''' picks the ORGnn column that is compared with STTORGID, and CustomerID is copied into each CPND
  ''' entry; a CustomerID of -1 turns off the customer filter in change_CCMDevice.
  ''' </summary>
  Public Structure DeviceListConfig
    Public cucm As String
    Public user As String
    Public pass As String
    Public STTORGID As Integer
    Public SITETABLE As Integer
    Public CustomerID As Integer
  End Structure


  ''' <summary>
  ''' The member order matters: change_CCMDevice tests CCMVersion &gt;= CCMVersion5x, and
  ''' CCMVersionNotFound (99) also passes that test, so it is excluded there by a separate check.
  ''' </summary>
  Private Enum EnumCCMVersion
    CCMVersion4
    CCMVersion4x
    CCMVersion5x
    CCMVersionNotFound = 99
  End Enum

  ''' <summary>
  ''' CPND only rewrites line texts; CheckInOut also picks a calling search space, always marks the
  ''' phone as changed and sets the phone language.
  ''' </summary>
  Public Enum EnumUpdateType
    adTypeCPND = 1
    adTypeCheckInOut = 2
  End Enum


  ''' <summary>
  ''' One entry per distinct directory number, as built by getCPNDDownloadExtensions.
  ''' </summary>
  Public Structure CPNDDownloadExtension
    Public Extnum As String
    Public ExtName As String
    Public MandantenID As Integer
  End Structure


  Private m_config As DeviceListConfig

  Public Sub New(ByVal config As DeviceListConfig)
    m_config = config

  End Sub

  ''' <summary>
  ''' Holds the message of the last exception caught in init or refresh; a later success does not
  ''' clear it.
  ''' </summary>
  Public Function getLastErrorMsg() As String
    Return lastErrorMessage
  End Function

  ''' <summary>
  ''' macAddress holds the device name from the device table and is the key in devices. ipAddress
  ''' stays empty until an IP lookup stores it, and extensions keep the line index order that
  ''' refresh reads.
  ''' </summary>
  Public Structure Device
    Public macAddress As String
    Public ipAddress As String
    Public extensions() As Extension

    ''' <summary>
    ''' Linear scan. On a match extIndex is the line position; without a match the For loop leaves
    ''' it at extensions.Length. If extensions is Nothing, the Length access throws, and the Catch
    ''' turns that into False.
    ''' </summary>
    Public Function ContainsExtension(ByVal ExtNumber As String, ByRef extIndex As Integer) As Boolean
      Try
        For extIndex = 0 To extensions.Length - 1
          If extensions(extIndex).directoryNumber = ExtNumber Then
            Return True
          End If
        Next
        Return False

      Catch ex As Exception
        Return False
      End Try
    End Function
  End Structure

  ''' <summary>
  ''' uuid is the numplan pkid. change_CCMDevice uses it to find the matching line in the getPhone
  ''' answer and as the key of the alerting name update.
  ''' </summary>
  Public Structure Extension
    Public directoryNumber As String
    Public display As String
    Public label As String
    Public alertingname As String
    Public uuid As Guid
  End Structure


  Private initialized As Boolean = False

  ''' <summary>
  ''' Device name mapped to a boxed Device. refresh replaces the whole table, and reads and writes
  ''' take lockObject.
  ''' </summary>
  Private devices As Hashtable

  ''' <summary>
  ''' Both stay Nothing until init succeeds; soap carries AXL queries and updates, ris carries
  ''' device lookups by name or IP.
  ''' </summary>
  Private soap As SoapRequest
  Private ris As SoapRequest

  Private CCMVersion As EnumCCMVersion

  Private lastErrorMessage As String = String.Empty

  Private lockObject As New Object
  ''' <summary>
  ''' Directory number mapped to device names joined with "|", guarded by LockExtNumDeviceMap rather
  ''' than lockObject.
  ''' </summary>
  Private m_ExtNumDeviceMap As Hashtable
  Private LockExtNumDeviceMap As New Object

  ''' <summary>
  ''' Creates empty tables first, so lookups work before the first refresh. Version 4 uses plain
  ''' http, 4x uses the same paths over https, and 5x uses port 8443. An unknown version returns
  ''' False. getCCmVersion rethrows its errors, and they end up in the Catch here.
  ''' </summary>
  Public Function init() As Boolean
    Try
      devices = New Hashtable()
      m_ExtNumDeviceMap = New Hashtable()

      Select Case getCCmVersion()
        Case EnumCCMVersion.CCMVersion4
          CCMVersion = EnumCCMVersion.CCMVersion4
          ris = New SoapRequest("http://" & Me.m_config.cucm & "/soap/astsvc.dll", Me.m_config.user, Me.m_config.pass)
          soap = New SoapRequest("http://" & Me.m_config.cucm & "/CCMApi/AXL/V1/soapisapi.dll", Me.m_config.user, Me.m_config.pass)

        Case EnumCCMVersion.CCMVersion4x
          CCMVersion = EnumCCMVersion.CCMVersion4x
          ris = New SoapRequest("https://" & Me.m_config.cucm & "/soap/astsvc.dll", Me.m_config.user, Me.m_config.pass)
          soap = New SoapRequest("https://" & Me.m_config.cucm & "/CCMApi/AXL/V1/soapisapi.dll", Me.m_config.user, Me.m_config.pass)

        Case EnumCCMVersion.CCMVersion5x
          CCMVersion = EnumCCMVersion.CCMVersion5x
          ris = New SoapRequest("https://" & Me.m_config.cucm & ":8443/realtimeservice/services/RisPort", Me.m_config.user, Me.m_config.pass)
          soap = New SoapRequest("https://" & Me.m_config.cucm & ":8443/axl/", Me.m_config.user, Me.m_config.pass)

        Case Else
          CCMVersion = EnumCCMVersion.CCMVersionNotFound
          Return False

      End Select
      initialized = True
      Return True
    Catch exp As Exception
      mod_glob.Log.LogError(exp, "CiscoDEviceList.Init", False)
      lastErrorMessage = exp.Message
      Return False

    End Try
  End Function


  ''' <summary>
  ''' Reads every device with its lines (in line index order, as getPhone lists them) from the
  ''' call manager and replaces the device table and the directory number map in one step.
  ''' </summary>
  Public Function refresh() As Boolean
    Dim response As New Xml.XmlDocument()
    Dim newDevices As New Hashtable
    Dim newMap As New Hashtable
    Dim dev As Device
    Dim ext As Extension
    Dim sql As String

    Try
      If soap Is Nothing Then
        Log.LogMsg("AXL-API not initalised, aborting refresh")
        Return False
      End If

      ' The query returns one row per device and line pair. Ordering by device name and
      ' numplanindex makes the loop below append each device's lines in line index order.
      sql = "select device.name, numplan.dnorpattern, devicenumplanmap.display, devicenumplanmap.label, numplan.alertingname, numplan.pkid" & vbCrLf
      sql = sql & "from device inner join devicenumplanmap on devicenumplanmap.fkdevice=device.pkid" & vbCrLf
      sql = sql & "inner join numplan on devicenumplanmap.fknumplan=numplan.pkid" & vbCrLf
      sql = sql & "order by device.name, devicenumplanmap.numplanindex"
      If Not soap.doRequest(SoapRequest.createSoapMessage_executeQuerySql(sql), response, "refresh") Then Return False

      ' The three wildcards step over the envelope, body and response wrapper; each row has one
      ' child element per selected column.
      For Each row As Xml.XmlNode In response.SelectNodes("/*/*/*/return/row")
        ext = Nothing
        ext.directoryNumber = row("dnorpattern").InnerText
        ext.display = row("display").InnerText
        ext.label = row("label").InnerText
        ext.alertingname = row("alertingname").InnerText
        ' A pkid that is not a GUID throws here and ends the refresh with the old tables still in
        ' place.
        ext.uuid = New Guid(row("pkid").InnerText)

        ' Device is a structure, so the stored copy is fetched, grown and written back under its
        ' name. The first row gives ReDim(0), an array of one; each later row adds one slot, so a
        ' device with two lines ends with extensions.Length = 2.
        dev = Nothing
        If newDevices.ContainsKey(row("name").InnerText) Then dev = newDevices.Item(row("name").InnerText)
        dev.macAddress = row("name").InnerText
        If dev.extensions Is Nothing Then ReDim dev.extensions(0) Else ReDim Preserve dev.extensions(dev.extensions.Length)
        dev.extensions(dev.extensions.Length - 1) = ext
        newDevices.Item(dev.macAddress) = dev

        ' A number shared by several phones collects their names, e.g. 200 on SEP1 and then on
        ' SEP2 gives "SEP1|SEP2".
        If newMap.ContainsKey(ext.directoryNumber) Then
          newMap.Item(ext.directoryNumber) = newMap.Item(ext.directoryNumber) & "|" & dev.macAddress
        Else
          newMap.Item(ext.directoryNumber) = dev.macAddress
        End If
      Next

      ' The new tables replace the old ones only after they are fully built, so readers see either
      ' the old set or the new one, and a failed refresh keeps the old one.
      SyncLock lockObject
        devices = newDevices
      End SyncLock
      SyncLock LockExtNumDeviceMap
        m_ExtNumDeviceMap = newMap
      End SyncLock
      Return True
    Catch exp As Exception
      Log.LogError(exp, "CiscoDeviceList.refresh", False)
      lastErrorMessage = exp.Message
      Return False
    End Try
  End Function

  Public ReadOnly Property DeviceCount() As Integer
    Get
      Return devices.Count
    End Get
  End Property

  ''' <summary>
  ''' Returns the "|"-joined device names for a directory number, or an empty string if the number
  ''' is unknown.
  ''' </summary>
  Default Public ReadOnly Property item(ByVal extnum As String) As String
    Get
      SyncLock Me.LockExtNumDeviceMap
        If m_ExtNumDeviceMap.ContainsKey(extnum) Then
          Return CStr(m_ExtNumDeviceMap.Item(extnum))
        Else
          Return String.Empty
        End If
      End SyncLock
    End Get
  End Property


  ''' <summary>
  ''' Appends to the caller's list without clearing it, so the list must not be Nothing. The first
  ''' device seen for a number supplies the name, and the order follows Hashtable enumeration, so
  ''' which device's display wins for a shared number is not fixed. An empty display falls back to
  ''' the line label.
  ''' </summary>
  Public Function getCPNDDownloadExtensions(ByRef Extensions As ArrayList) As Boolean
    Dim seenNumbers As New Hashtable
    Dim dev As Device
    Dim ext As Extension
    Dim cpnd As CPNDDownloadExtension

    Try
      SyncLock lockObject
        For Each dev In devices.Values
          For Each ext In dev.extensions
            If Not seenNumbers.ContainsKey(ext.directoryNumber) Then
              seenNumbers.Add(ext.directoryNumber, "")
              cpnd = Nothing
              cpnd.Extnum = ext.directoryNumber
              cpnd.ExtName = ext.display
              If cpnd.ExtName.Equals(String.Empty) Then
                cpnd.ExtName = ext.label
              End If
              cpnd.MandantenID = m_config.CustomerID
              Extensions.Add(cpnd)
            End If
          Next
        Next
      End SyncLock
      Return True
    Catch exp As Exception
      Log.LogError(exp, "getCPNDownloadExtensions", False)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns the cached device when it already has an IP. Otherwise it asks RIS by name while still
  ''' holding lockObject, so other lookups wait for that network call.
  ''' </summary>
  Public Function getDeviceIPFromDevice(ByVal DeviceName As String, ByRef device As Device) As Boolean
    Dim ip As String

    Try
      ip = String.Empty
      SyncLock lockObject

        For Each dev As Device In devices.Values
          If dev.macAddress = DeviceName Then
            If dev.ipAddress <> String.Empty Then
              device = dev
              Return True
            End If
          End If
        Next

        ip = queryDeviceIPByName(DeviceName)
        If ip.Length > 0 Then

          device = devices.Item(DeviceName)
          device.ipAddress = ip
          ' Device is a structure, so the Hashtable holds a boxed copy. The updated IP only
          ' sticks because the copy is written back here. A device the list does not hold (no
          ' lines) is not added.
          If devices.ContainsKey(DeviceName) Then devices.Item(DeviceName) = device
          Return True
        End If

        Return False
      End SyncLock
    Catch ex As Exception
      Log.LogError(ex, "CiscoDeviceList_getIPFromDevice", False)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' The first cached device with this IP wins. Otherwise RIS resolves the IP to a device name, and
  ''' the IP is stored on that device.
  ''' </summary>
  Public Function getDeviceByIp(ByVal ipAddress As String, ByRef device As Device) As Boolean
    Dim devicename As String

    Try
      devicename = String.Empty
      SyncLock lockObject

        For Each dev As Device In devices.Values
          If dev.ipAddress = ipAddress Then
            device = dev
            Return True
          End If
        Next

        devicename = queryDeviceByIp(ipAddress)
        If devicename.Length > 0 Then

          device = devices.Item(devicename)
          device.ipAddress = ipAddress
          ' Device is a structure, so the change to the local copy must be stored back under the
          ' device name to be cached. A device the list does not hold (no lines) is not added.
          If devices.ContainsKey(devicename) Then devices.Item(devicename) = device
          Return True
        End If

        Return False
      End SyncLock
    Catch ex As Exception
      Log.LogError(ex, "CiscoDeviceList_getDevicebyIP", False)
      Return False
    End Try


  End Function

  ''' <summary>
  ''' Tries the 5.x answer layout (item elements) first and then the 4.x layout (CmNode/CmDevice).
  ''' Any error, such as a missing count node, is logged and gives an empty string.
  ''' </summary>
  Private Function queryDeviceIPByName(ByVal DeviceName As String) As String

    Try
      Dim response As New Xml.XmlDocument()
      Dim IpAddressNode As Xml.XmlNode

      If ris Is Nothing Then
        Log.LogMsg("RIS-API not initalised, aborting query")
        Return String.Empty
      End If

      If ris.doRequest(SoapRequest.createRisSoapMessage_selectCmDeviceByName(DeviceName), response, "queryDeviceByName") Then

        If Val(response.SelectSingleNode("/*/*/*/*/TotalDevicesFound").InnerText) > 0 Then

          IpAddressNode = response.SelectSingleNode("/*/*/*/*/CmNodes/item/CmDevices/item/IpAddress")
          If IpAddressNode Is Nothing Then
            IpAddressNode = response.SelectSingleNode("/*/*/*/*/CmNodes/CmNode/CmDevices/CmDevice/IpAddress")
          End If
          Return IpAddressNode.InnerText
        Else
          Return String.Empty
        End If
      End If

      Return (String.Empty)

    Catch ex As Exception
      Log.LogError(ex, "queryDeviceByName", True)
      Return String.Empty
    End Try
  End Function

  ''' <summary>
  ''' step_ records how far the lookup got, so the error log shows the failing stage. The answer
  ''' layout is chosen by the version that init detected.
  ''' </summary>
  Private Function queryDeviceByIp(ByVal ip As String) As String
    ' used with ris-soap
    Dim step_ As String = String.Empty

    Try
      Dim response As New Xml.XmlDocument()

      step_ = "Do RIS-Request"
      If ris.doRequest(SoapRequest.createRisSoapMessage_selectCmDeviceByIP(ip), response, "queryDeviceByIP") Then
        step_ = "Got OK-Answer"
        If Val(response.SelectSingleNode("/*/*/*/*/TotalDevicesFound").InnerText) > 0 Then
          step_ = "Found Devices"
          Select Case CCMVersion
            Case EnumCCMVersion.CCMVersion4, EnumCCMVersion.CCMVersion4x
              step_ = "Get Device from XML - CCM4"
              Return response.SelectSingleNode("/*/*/*/*/CmNodes/CmNode/CmDevices/CmDevice/Name").InnerText

            Case EnumCCMVersion.CCMVersion5x
              step_ = "Get Device from XML - CCM5"
              Return response.SelectSingleNode("/*/*/*/*/CmNodes/item/CmDevices/item/Name").InnerText

            Case Else
              step_ = "Get Device from XML - Error"
              Return String.Empty
          End Select
        Else
          step_ = "No Device found"
          Return String.Empty
        End If
      End If
      step_ = "RES-Request failure"
      Return (String.Empty)
    Catch ex As Exception
      Log.LogError(ex, "queryDeviceByIP Step:" & step_, True)
      Return String.Empty
    End Try
  End Function

  ''' <summary>
  ''' Returns a copy of the stored structure, so changes to the result do not reach the table.
  ''' </summary>
  Public Function getDevice(ByVal macAddress As String) As Device
    SyncLock lockObject

      If devices.ContainsKey(macAddress) Then
        Return devices.Item(macAddress)
      End If
    End SyncLock
  End Function

  ''' <summary>
  ''' CCMDevice is the loop variable itself, so on a match it holds the device found and ExtIndex
  ''' holds the line position. The first match in Hashtable order wins.
  ''' </summary>
  Public Function getFirstDeviceByExtNumber(ByVal ExtensionNumber As String, ByRef ExtIndex As Integer, ByRef CCMDevice As Device) As Boolean

    Try

      SyncLock lockObject
        For Each CCMDevice In devices.Values
          If CCMDevice.ContainsExtension(ExtensionNumber, ExtIndex) = True Then
            Return True
          End If
        Next
      End SyncLock
      Return False

    Catch ex As Exception
      Log.LogError(ex, "getFirstDeviceByExtNumber", False)

    End Try
  End Function


  ''' <summary>
  ''' Reads the phone's lines with getPhone. If there are any, it loads the ORG00 row for orgnum and
  ''' rebuilds every line: the line whose uuid matches extensions(ExtIndex) gets new texts, and the
  ''' others keep theirs. updatePhone is sent only when HasChanged is set, and it is followed on 5.x
  ''' by the language and alerting name updates and then a device reset.
  ''' </summary>
  Public Function change_CCMDevice(ByVal CCMdevice As Device, ByVal orgnum As String, ByVal ExtIndex As Integer, ByVal UpdateType As EnumUpdateType, Optional ByVal DefCheckin As String = "", Optional ByVal DefCheckout As String = "", Optional ByVal isCheckin As Boolean = False) As Boolean
    Dim rs As New ADODB.Recordset
    Dim sql As String
    Dim css As String
    Dim userState As String
    Dim siteColumn As String
    Dim orgName As String
    Dim language As String
    Dim strLine As String
    Dim doc As New Xml.XmlDocument
    Dim req As Xml.XmlDocument
    Dim devUpdate As mod_glob.DeviceUpdate

    devUpdate = Nothing

    Try

      ' SITETABLE 3 gives "ORG03"; the column is compared with STTORGID in the WHERE clause below.
      siteColumn = "ORG" & Me.m_config.SITETABLE.ToString("00")
      If gisDebug Then Log.LogMsg("Hole getPhone-XML für Device " & CCMdevice.macAddress)

      req = SoapRequest.createSoapMessage_getPhone(CCMdevice.macAddress)
      If soap.doRequest(req, doc, "getPhone") = False Then
        Log.LogMsg("Fehler in doRequest: getPhone")
        Return False
      End If

      If gisDebug Then Log.LogMsg("Got Answer from getPhone-XML:" & doc.InnerText)

      Dim nl As Xml.XmlNodeList = doc.SelectNodes("/*/*/*/return/device/lines/line")
      Dim node As Xml.XmlNode
      If nl.Count > 0 Then
        devUpdate.MACAdresse = CCMdevice.macAddress

        If UpdateType = EnumUpdateType.adTypeCPND Then

          sql = "SELECT TOP 1 ORG00.ORGNUM,ORG00.ORGNAM, ORG00.USERSTATE, ORG00.CCMLANGUAGE, ORG00.fld_hotorigname" & vbCrLf
        Else
          sql = "SELECT TOP 1 ORG00.ORGNUM,ORG00.ORGNAM, ORG00.USERSTATE, ORG00.CCMLANGUAGE, ORG00.fld_hotorigname" & vbCrLf
          sql = sql & ",org00.statreq as checkin,org00.ccmcsscheckin as csscheckin, org00.ccmcsscheckout as csscheckout" & vbCrLf
        End If
        sql = sql & "FROM ORG00 WHERE " & siteColumn & "=" & Me.m_config.STTORGID & vbCrLf
        ' Single quotes in orgnum are doubled to keep the string literal intact.
        sql = sql & "AND ORGNUM = '" & Replace(orgnum, "'", "''") & "'"

        If Me.m_config.CustomerID <> -1 Then
          sql = sql & "AND fld_customerid =" & m_config.CustomerID
        End If

        rs.Open(sql, mod_glob.CDB, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly, -1)
        ' With no matching row no lines are built and HasChanged stays unset, so nothing is sent
        ' and the function returns True.
        If rs.EOF = False Then
          If UpdateType = EnumUpdateType.adTypeCheckInOut Then

            ' A non-zero checkin value selects csscheckin, otherwise csscheckout; an empty column
            ' falls back to DefCheckin or DefCheckout.
            If not_null(rs.Fields("checkin").Value, 0) <> 0 Then
              css = not_null(rs.Fields("csscheckin").Value, "")
              If css.Equals(String.Empty) Then
                css = DefCheckin
              End If
            Else

              css = not_null(rs.Fields("csscheckout").Value, "")
              If css.Equals(String.Empty) Then
                css = DefCheckout
              End If
            End If

            devUpdate.CSS = css
            devUpdate.HasChanged = True
          Else
            devUpdate.CSS = ""
          End If

          userState = not_null(rs.Fields("userstate").Value, "")


          ReDim devUpdate.Lines(nl.Count - 1)
          For i As Integer = 0 To nl.Count - 1

            node = nl.Item(i)


            orgName = String.Empty

            devUpdate.Lines(i).index = node.Attributes("index").InnerText

            ' Braces are stripped and the text is upper-cased before parsing, so the braced and
            ' bare forms both match the uuid stored by refresh.
            Dim uuid As New Guid(node("dirn").Attributes("uuid").InnerText.ToUpper.Replace("{", "").Replace("}", ""))

            If uuid.Equals(CCMdevice.extensions(ExtIndex).uuid) Then
              devUpdate.Lines(i).DirNumber = orgnum
              ' A check-out update (CheckInOut with isCheckin False) uses fld_hotorigname; every
              ' other case uses orgnam.
              If Not isCheckin And UpdateType = EnumUpdateType.adTypeCheckInOut Then
                orgName = not_null(rs.Fields("fld_hotorigname").Value, "")
              Else
                orgName = not_null(rs.Fields("orgnam").Value, "")
              End If

              If Not node("label") Is Nothing Then
                ' The number is kept in front only if the old text already contained it. With
                ' orgnum "4711", userState "DND" and orgName "Smith", the label "4711 Room"
                ' becomes "4711 DND Smith", while "Room" becomes "DND Smith". Trim drops the
                ' spaces left by empty parts.
                If node("label").InnerText.IndexOf(orgnum) <> -1 Then
                  strLine = orgnum & " " & userState & " " & orgName
                Else
                  strLine = userState & " " & orgName
                End If
                devUpdate.Lines(i).hasLabel = True
              Else
                strLine = String.Empty
                devUpdate.Lines(i).hasLabel = False

              End If
              devUpdate.Lines(i).Label = strLine.Trim()

              If node("display").InnerText.IndexOf(orgnum) <> -1 Then
                strLine = orgnum & " " & userState & " " & orgName
              Else
                strLine = userState & " " & orgName
              End If
              devUpdate.Lines(i).Display = strLine.Trim()

              If CCMdevice.extensions(ExtIndex).alertingname.IndexOf(orgnum) <> -1 Then
                strLine = orgnum & " " & userState & " " & orgName
              Else
                strLine = userState & " " & orgName
              End If
              devUpdate.Lines(i).Alerting = strLine.Trim()
            Else
              ' Lines other than the target copy their current label and display, so updatePhone
              ' leaves them unchanged.
              If Not node("label") Is Nothing Then
                devUpdate.Lines(i).Label = node("label").InnerText
                devUpdate.Lines(i).hasLabel = True
              Else
                devUpdate.Lines(i).Label = String.Empty
                devUpdate.Lines(i).hasLabel = False
              End If
              devUpdate.Lines(i).Display = node("display").InnerText
            End If

            devUpdate.Lines(i).DirNumber = node("dirn").Attributes("uuid").InnerText
            ' Ring setting, E.164 mask, dial plan and MWL policy are copied from getPhone, so the
            ' update sends them back as they are.
            devUpdate.Lines(i).ringSetting = node("ringSetting").InnerText
            devUpdate.Lines(i).E164Mask = node("e164Mask").InnerText
            devUpdate.Lines(i).DialPlan = node("dialPlanWizardId").InnerText
            devUpdate.Lines(i).MWLPolicy = node("mwlPolicy").InnerText

            ' A line counts as changed only if its new label or display differs from the text
            ' getPhone returned.
            If (devUpdate.Lines(i).hasLabel = True) AndAlso (Not devUpdate.Lines(i).Label = node("label").InnerText) Then devUpdate.HasChanged = True
            If Not devUpdate.Lines(i).Display = node("display").InnerText Then devUpdate.HasChanged = True


            node = Nothing
          Next
        End If
        If devUpdate.HasChanged Then

          req = SoapRequest.createSoapMessage_updatePhone(devUpdate)
          If soap.doRequest(req, doc, "updatePhone") Then
            If gisDebug Then Log.LogMsg("Got Answer from updatePhone-XML:" & doc.InnerText)

            If UpdateType = EnumUpdateType.adTypeCheckInOut Then
              ' An empty or blank ccmlanguage falls back to "en".
              language = not_null(rs.Fields("ccmlanguage").Value, String.Empty)
              If language.Trim.Equals(String.Empty) Then
                language = "en"
              End If

              If gisDebug Then Log.LogMsg("Trying to change CCM-Language")

              ' Only 5.x gets the SQL updates; CCMVersionNotFound is 99 and would otherwise pass
              ' the >= test.
              If (CCMVersion >= EnumCCMVersion.CCMVersion5x) And (CCMVersion <> EnumCCMVersion.CCMVersionNotFound) Then
                Try
                  doUpdatePhoneLanguage(CCMdevice.macAddress, language)
                Catch ex As Exception
                  Log.LogError(ex, "change_CCMDEvice - doUpdatePhoneLanguage", True)

                End Try
              End If
            End If

            If gisDebug Then Log.LogMsg("Trying to change Alerting-Name")

            If (CCMVersion >= EnumCCMVersion.CCMVersion5x) And (CCMVersion <> EnumCCMVersion.CCMVersionNotFound) Then
              Try
                ' Uses Lines(ExtIndex) because refresh orders extensions by numplanindex, the same
                ' order getPhone lists the lines in.
                doUpdateAlertingName(CCMdevice.extensions(ExtIndex).uuid.ToString, devUpdate.Lines(ExtIndex).Alerting)
              Catch ex As Exception
                Log.LogError(ex, "change_CCMDEvice - doUpdateAlertingName", True)
              End Try
            End If

            If gisDebug Then Log.LogMsg("Trying to reset phone")
            ' The reset makes the phone load the new settings; its result is not checked.
            req = SoapRequest.createSoapMessage_doDeviceReset(CCMdevice.macAddress)
            soap.doRequest(req, doc, "doDeviceReset")
            If gisDebug Then Log.LogMsg("Got Answer from doDeviceReset-XML:" & doc.InnerText)
          Else
            Return False
          End If
        End If

      End If
      Return True

    Catch ex As Exception
      Log.LogError(ex, "check_CCMDevice", False)
    Finally
      ' The recordset is closed on every path, including early returns and exceptions.
      DbCloseRecordset(rs)
    End Try

  End Function


  ''' <summary>
  ''' Sets the alerting name of the numplan row whose pkid contains the bare GUID. Quotes in the
  ''' name are doubled. Request errors propagate to change_CCMDevice, which logs them.
  ''' </summary>
  Private Sub doUpdateAlertingName(ByVal pkid As String, ByVal strAlertingName As String)
    Dim sql As String
    Dim response As Xml.XmlDocument = Nothing
    Dim req As Xml.XmlDocument

    sql = "update NumPlan set alertingname='" & Replace(strAlertingName, "'", "''") & "'" & vbCrLf
    sql = sql & "where NumPlan.pkid like '%" & pkid.Replace("{", "").Replace("}", "") & "%'"

    req = SoapRequest.createSoapMessage_executeUpdateSQL(sql)

    If soap.doRequest(req, response, "doUpdateAlertingName") Then
      If gisDebug Then Log.LogMsg("Got Answer from doUpdateAlertingName:" & response.InnerText)
    End If

  End Sub

  ''' <summary>
  ''' Sets the device locale through a subquery that maps a browser language code (e.g. "en") to a
  ''' user locale, for the device with this name.
  ''' </summary>
  Private Sub doUpdatePhoneLanguage(ByVal deviceName As String, ByVal strLanguage As String)
    Dim sql As String
    Dim response As Xml.XmlDocument = Nothing
    Dim req As Xml.XmlDocument

    sql = "update device set tkuserlocale=(select tkuserlocale from userlocalebrowserlanguagemap as ul" & vbCrLf
    sql = sql & "inner join typelanguage as tl on ul.tklanguage_browser=tl.enum where tl.code='" & Replace(strLanguage, "'", "''") & "')" & vbCrLf
    sql = sql & "where name='" & Replace(deviceName, "'", "''") & "'"

    req = SoapRequest.createSoapMessage_executeUpdateSQL(sql)

    If soap.doRequest(req, response, "doUpdatePhoneLanguage") Then
      If gisDebug Then Log.LogMsg("Got Answer from doUpdatePhoneLanguage-XML:" & response.InnerText)
    End If


  End Sub

  ''' <summary>
  ''' Probes with a small query in the order 4 over http, 4 over https, then 5.x on 8443. Only the
  ''' transport status is checked, and the first endpoint that answers decides the version.
  ''' Exceptions are rethrown with their message only, and init catches them.
  ''' </summary>
  Private Function getCCmVersion() As EnumCCMVersion
    Dim response As New Xml.XmlDocument()

    Dim probe As SoapRequest
    Try

      probe = New SoapRequest("http://" & Me.m_config.cucm & "/CCMApi/AXL/V1/soapisapi.dll", Me.m_config.user, Me.m_config.pass)

      Log.LogMsg("Trying to connect to:http://" & Me.m_config.cucm & "/CCMApi/AXL/V1/soapisapi.dll")

      probe.doRequest(SoapRequest.createSoapMessage_executeQuerySql("select top 1 name from device"), response, "getCCMVersion CCM 4 HTTP")
      If Not probe.Status = System.Net.WebExceptionStatus.Success Then

        Log.LogMsg("Trying to connect to:https://" & Me.m_config.cucm & "/CCMApi/AXL/V1/soapisapi.dll")
        probe = New SoapRequest("https://" & Me.m_config.cucm & "/CCMApi/AXL/V1/soapisapi.dll", Me.m_config.user, Me.m_config.pass)

        probe.doRequest(SoapRequest.createSoapMessage_executeQuerySql("select top 1 name from device"), response, "getCCMVersion CCM 4 HTTPS")
        If Not probe.Status = System.Net.WebExceptionStatus.Success Then

          Log.LogMsg("Trying to connect to:https://" & Me.m_config.cucm & ":8443/axl/")
          probe = New SoapRequest("https://" & Me.m_config.cucm & ":8443/axl/", Me.m_config.user, Me.m_config.pass)
          probe.doRequest(SoapRequest.createSoapMessage_executeQuerySql("select top 1 name from device"), response, "getCCMVersion CCM 5")
          If Not probe.Status = System.Net.WebExceptionStatus.Success Then
            Log.LogMsg("Could not get CallmanagerVersion")
            Return EnumCCMVersion.CCMVersionNotFound
          End If
          Return EnumCCMVersion.CCMVersion5x
        End If
        Return EnumCCMVersion.CCMVersion4x
      End If
      Return EnumCCMVersion.CCMVersion4

    Catch ex As Exception
      Log.LogError(ex, "getCCMVersion", False)

      Throw New Exception(ex.Message)

    End Try

  End Function

End Class
