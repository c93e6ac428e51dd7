' Reads and edits user objects on an Innovaphone PBX through its SOAP admin web service. Each
' Friend method either runs the paged download loop itself or goes through
' Innovaphone_ChangeUserObject. Both paths open their own session with Create_PBX_connection, look
' users up with FindUser in pages of up to 100, and close the session with End_PBX_connection, so
' no connection state survives between calls. A write fetches the user's XML with a show command,
' changes one attribute and sends the element back in a modify command. The instance holds only
' the PBX address, the admin credentials, the application name and the flags given to a
' constructor.
Imports ADODB
Imports System
Imports System.Xml


Public Class clsInnovaphoneSoap
    ''' <summary>
    ''' Connection settings kept for the object's lifetime; Create_PBX_connection reads them on
    ''' every call to build the service URL, the credentials and the session.
    ''' </summary>
    Private m_InnovaphoneIP As String
    Private m_Innovaphone_AdminUser As String
    Private m_Innovaphone_Passwd As String
    ''' <summary>
    ''' When True, Innovaphone_HardWareID and Innovaphone_HotelFilter leave the long and short names
    ''' alone; Innovaphone_CPNDUPLOAD does not look at it.
    ''' </summary>
    Private m_suppressnamechange As Boolean
    ''' <summary>
    ''' Application name handed to pbx.Initialize each time a session is opened.
    ''' </summary>
    Private m_ModifyApplication As String
    ''' <summary>
    ''' Switches on the extra logging in the download and search loops; Innovaphone_ChangeUserObject
    ''' checks gisDebug instead.
    ''' </summary>
    Private m_isdebug As Boolean

    Private Const DoubleQuote As String = """"
    Public Sub New(ByVal InnovaphoneIP As String, ByVal Innovaphone_AdminUser As String, ByVal Innovaphone_Passwd As String, ByVal isDebug As Boolean)
        ' Defaults to application "evtanex" and allows name changes.
        Me.New(InnovaphoneIP, Innovaphone_AdminUser, Innovaphone_Passwd, isDebug, "evtanex", False)
    End Sub
    Public Sub New(ByVal InnovaphoneIP As String, ByVal Innovaphone_AdminUser As String, ByVal Innovaphone_Passwd As String, ByVal isDebug As Boolean, ByVal suppressnamechange As Boolean)
        Me.New(InnovaphoneIP, Innovaphone_AdminUser, Innovaphone_Passwd, isDebug, "evtanex", suppressnamechange)
    End Sub
    ''' <summary>
    ''' All overloads end here, and nothing talks to the PBX yet, so a wrong address or password
    ''' only shows up later as failed method calls.
    ''' </summary>
    Public Sub New(ByVal InnovaphoneIP As String, ByVal Innovaphone_AdminUser As String, ByVal Innovaphone_Passwd As String, ByVal isDebug As Boolean, ByVal ModifyApplication As String, ByVal suppressnamechange As Boolean)
        m_InnovaphoneIP = InnovaphoneIP
        m_Innovaphone_AdminUser = Innovaphone_AdminUser
        m_ModifyApplication = ModifyApplication
        m_Innovaphone_Passwd = Innovaphone_Passwd
        m_suppressnamechange = suppressnamechange
        m_isdebug = isDebug
        Log.LogMsg("Created new Instance of Innovaphone SOAP-Class. Debug:" & m_isdebug)

    End Sub

    ''' <summary>
    ''' Attribute names of a PBX user object as they appear in the show and modify XML; each one is
    ''' passed as sAttribute to Innovaphone_ChangeUserObject.
    ''' </summary>
    Private Structure struct_Innovaphone_Attribute
        Const ObjectType As String = "v501"
        Const LongName As String = "cn"
        Const DisplayName As String = "dn"
        Const Name As String = "h323"
        Const Filter As String = "filter"
        Const DivertFilter As String = "cd-filter"
        Const Durchwahl As String = "e164"
        Const HardWareID As String = "hw-id"
        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance field, and this private
        ''' member supplies it; the constants alone would not compile.
        ''' </summary>
        Private sGehtNetOhne As String
    End Structure
    ''' <summary>
    ''' Instance used only to reach the constants above.
    ''' </summary>
    Private Innovaphone_UserAttribute As struct_Innovaphone_Attribute
    ''' <summary>
    ''' One extension as filled by Innovaphone_CPNDDOWNLOAD: Number holds the user's e164 and Name
    ''' holds its h323.
    ''' </summary>
    Public Structure INNO_NEBENSTELLE
        Dim Number As String
        Dim Name As String
    End Structure
    ''' <summary>
    ''' Setzt Lang- und Anzeigenamen sowie optional den Kurznamen einer Nebenstelle
    ''' </summary>
    ''' <param name="sDestination_Number">Nummer der Nebenstelle</param>
    ''' <param name="sLongName">Langname der Nebenstelle</param>
    ''' <param name="sShortName">Kurzname der Nebenstelle (optional)</param>
    ''' <returns>True, wenn der Kurzname erfolgreich gesetzt wurde, sonst False</returns>
    Friend Function Innovaphone_CPNDUPLOAD(ByVal sDestination_Number As String, ByVal sLongName As String, Optional ByVal sShortName As String = "") As Boolean
        ' The long name is written first, and its failure stops everything; the result of the
        ' display name write is ignored.
        Try
            If Innovaphone_ChangeUserObject(sDestination_Number, Innovaphone_UserAttribute.LongName, sLongName) = False Then Return False
            Call Innovaphone_ChangeUserObject(sDestination_Number, Innovaphone_UserAttribute.DisplayName, sLongName)
            ' With a blank or whitespace-only short name the function reaches its end without a
            ' Return and yields the Boolean default False, so True can come only from the h323
            ' write.
            If Len(Trim(sShortName)) > 0 Then
                Return Innovaphone_ChangeUserObject(sDestination_Number, Innovaphone_UserAttribute.Name, sShortName)
            End If
        Catch ex As Exception
            Log.LogError(ex, "Innovaphone_CPNDUPLOAD", True)
            Return False
        End Try
    End Function

    'Downloads the Extensions of the PBX to Innova_Nbst(x)
    Friend Function Innovaphone_CPNDDOWNLOAD(ByRef Innova_Nbst() As INNO_NEBENSTELLE, ByVal CODEPrefix As String) As Boolean
        Dim GUID_FIRST As Boolean = False ' erster GUID der abgerufenen Serie von Benutzern
        Dim newINNO_NEBENSTELLE As INNO_NEBENSTELLE
        Dim extensions As New ArrayList
        Dim ProcessStep As String = String.Empty
        Dim pbx As Innovaphone_SOAP.Innovaphone1.pbx = Nothing
        Dim session_h As Integer
        Try
            Dim pbxUserInfo() As Innovaphone1.UserInfo
            Dim nonblock As Boolean
            Dim userFilter As String = "User"

            'Hashtable aufbauen um doppelte Nummern auszuschließen
            Dim hashExistingGUIDs As New Hashtable()
            Dim firstEntry As String
            Dim lastEntry As String
            Dim ctr As Integer

            ProcessStep = "Create PBX-Connection"
            ' Every call opens its own session, ended after all pages are read or on an error.
            pbx = Create_PBX_connection(session_h)
            ' A failed connect has already been logged by Create_PBX_connection and leaves no
            ' session to end.
            If pbx Is Nothing Then
                Return False
            End If
            ProcessStep = "Fetch UserInfo"
            If m_isdebug Then
                Log.LogMsg("Begin CPND Download")
            End If
            ' The first page starts from an empty name and holds at most 100 users; later pages
            ' restart from the cn of the last user read.
            pbxUserInfo = pbx.FindUser(userFilter, "", "", "", 100, nonblock)
            If m_isdebug Then
                Log.LogMsg(String.Format("Got {0} UserInfo-Objects", pbxUserInfo.Length))
            End If
            ' Paging ends through one of the Exit Do statements below or through an exception
            ' reaching the outer handler.
            Do While GUID_FIRST = False
                For ctr = 0 To pbxUserInfo.Length - 1
                    Try
                        Log.LogMsg("processing item " & ctr)
                        ' Empty slots are skipped before anything is read from them, so they add
                        ' neither an extension nor a guid.
                        If pbxUserInfo(ctr) Is Nothing Then
                            Log.LogMsg("pbxUserInfo " & ctr & " is nothing")
                            Continue For
                        End If

                        'Änderung wegen des geänderten Types für CTI Extensions ab Innovaphone > V6
                        'Sometimes some Entries come with Nothing - therefore I do not use the pbxUserInfo(ctr) directly, but an additional variable.
                        Dim UserInfoRecord As Innovaphone1.UserInfo = pbxUserInfo(ctr)
                        Dim objType As String = String.Empty
                        ProcessStep = "Check Type"
                        Dim isValidType As Boolean = False

                        ' A failure while reading the type is logged and leaves isValidType False,
                        ' so the record is not listed, but its guid is still recorded below.
                        Try
                            objType = UserInfoRecord.type
                            If objType Is Nothing Then objType = String.Empty
                            Select Case objType.ToLower
                                Case "ep"
                                    isValidType = True
                                Case "map"
                                    isValidType = True
                                Case Else
                                    ' Any other type counts only if CustomTypes contains it
                                    ' followed by a pipe, compared case-insensitively; for
                                    ' example, a list "abc|xyz|" accepts the type "XYZ".
                                    If CustomTypes.ToLower.IndexOf(objType.ToLower & "|") <> -1 Then isValidType = True
                            End Select
                        Catch ex As Exception
                            Log.LogError(ex, "Innovaphone_CPNDDOwnload - checkType", True)
                        End Try
                        If isValidType Then
                            ProcessStep = "Retrieve Info"
                            ' INNO_NEBENSTELLE is a structure, so extensions.Add stores a boxed copy and
                            ' reusing newINNO_NEBENSTELLE for the next row does not change earlier
                            ' entries.
                            With newINNO_NEBENSTELLE
                                .Number = UserInfoRecord.e164
                                .Name = UserInfoRecord.h323
                                ' A guid already in the table came from an earlier record, for
                                ' example a user repeated at the start of the next page, so it is
                                ' not listed twice. Records with an empty e164 are never listed.
                                If hashExistingGUIDs.ContainsKey(UserInfoRecord.guid) = False AndAlso .Number.Length <> 0 Then
                                    ProcessStep = "Check CODEPREFIX"
                                    'NEW - Alarmnummern ignorieren:
                                    If (CODEPrefix.Trim.Length <> 0) AndAlso (.Name.StartsWith(CODEPrefix)) Then
                                        Log.LogMsg(String.Format("Found CodePrefix {0} in Extension {1}:'{2}' - ignoring", CODEPrefix, .Number, .Name))
                                        Continue For
                                    End If
                                    extensions.Add(newINNO_NEBENSTELLE)
                                End If
                            End With
                        End If

                        If m_isdebug Then
                            Log.LogMsg("pbxUserinfo: guid:" & UserInfoRecord.guid & " e164:" & UserInfoRecord.e164 & " h323:" & UserInfoRecord.h323 & " Type:" & objType & " GUID:" & UserInfoRecord.guid & " Counter:" & ctr)

                        End If
                        ProcessStep = "Add to HashCollection"
                        ' Every processed record's guid is recorded whether it was listed or not,
                        ' so the test above refuses a later duplicate.
                        If Not hashExistingGUIDs.ContainsKey(UserInfoRecord.guid) Then
                            hashExistingGUIDs.Add(UserInfoRecord.guid, "")
                        End If


                    Catch ex As Exception
                        Log.LogError(ex, "Innovaphone_CPNDDOWNLOAD -> loop Step:" & ProcessStep, True)

                    End Try
                Next
                If GUID_FIRST = False Then
                    'We need to fetch the next 100 entries.
                    If m_isdebug Then
                        Log.LogMsg("Fetch next 100 Objects")

                    End If
                    ' The next request starts at the cn of this page's last user, and the first cn
                    ' is kept so a page that comes back again can be recognised.
                    lastEntry = pbxUserInfo(pbxUserInfo.GetUpperBound(0)).cn
                    firstEntry = pbxUserInfo(0).cn
                    pbxUserInfo = pbx.FindUser(userFilter, lastEntry, "", "", 100, nonblock)
                    ' An empty page has no users after the last one read: paging ends there too.
                    If pbxUserInfo.Length = 0 Then Exit Do
                    If m_isdebug Then
                        Log.LogMsg(String.Format("FirstEntry: {0} UserInfo(0): {1}", firstEntry, pbxUserInfo(0).cn))

                    End If
                    ' Worked case: if the final page holds "X","Y","Z", the request from "Z" may
                    ' return a page starting with "Z". That differs from "X", so one more round
                    ' runs, and the guid check drops the repeated "Z". The next page from "Z" then
                    ' starts with "Z" again and equals firstEntry, so the loop stops.
                    If firstEntry = pbxUserInfo(0).cn Then
                        'we most probably reached the end, because the next record was equal to our sorting row
                        Log.LogMsg("CPNDDownload - FirstEntry = pbxUserInfo(0).cn:" & firstEntry)
                        Exit Do
                    End If
                    If m_isdebug Then
                        Log.LogMsg(String.Format("Got {0} UserInfo-Objects", pbxUserInfo.Length))

                    End If
                End If
            Loop
            ProcessStep = "End PBX-Connection"
            End_PBX_connection(pbx, session_h)
            pbxUserInfo = Nothing
            ProcessStep = "Generate Ret_val"
            ' A non-zero count converts to True. With no extension at all, the ByRef array is left
            ' unchanged and False is returned.
            If extensions.Count Then
                Dim objRet As INNO_NEBENSTELLE()
                'Rückgabearray definieren
                ReDim objRet(extensions.Count - 1)
                ProcessStep = "Get through UserInfoArray"
                'Array füllen
                For objCtr As Integer = 0 To extensions.Count - 1
                    ' Each ArrayList item is an Object boxing the structure and is unboxed back
                    ' into the typed array.
                    objRet(objCtr) = extensions(objCtr)
                Next
                'Array zurückgeben
                Innova_Nbst = objRet

                Return True
            Else
                'leere Antwort
                Return False
            End If
        Catch ex As Exception
            Log.LogError(ex, "Innovaphone_CPNDDOWNLOAD Step:" & ProcessStep, True)
            ' Only a connection that was created has a session to end.
            If Not pbx Is Nothing Then End_PBX_connection(pbx, session_h)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Moves a hardware id between the room extension and the virtual extension: check-in puts it
    ''' on sVirtualNumber and check-out puts it on sRoom_Number. Only the result of the final
    ''' assignment is returned.
    ''' </summary>
    Friend Function Innovaphone_HardWareID(ByVal sRoom_Number As String, ByVal sVirtualNumber As String, ByVal new_HardWareID As String, ByVal NewDescription As String, ByVal isCheckin As Boolean) As Boolean
        Try
            Dim result As Boolean
            ' Both name writes target the virtual number on either path, and their results are
            ' ignored.
            If m_suppressnamechange = False Then
                Call Innovaphone_ChangeUserObject(sVirtualNumber, Innovaphone_UserAttribute.LongName, NewDescription)
                Call Innovaphone_ChangeUserObject(sVirtualNumber, Innovaphone_UserAttribute.Name, NewDescription)
            End If

            'Ein- oder Auschecken? 
            If isCheckin Then
                'Virtual löschen und dann die Mawi-PKey anmelden
                ' es scheint zu reichen, den Virtual "nur" umzumelden. hier die Casio-PKey zu löschen, da er sonst so richtig "eingefallen" ist...
                Call Innovaphone_ChangeUserObject(sRoom_Number, Innovaphone_UserAttribute.HardWareID, "")
                ' The room's id is cleared first so that the device ends up on the virtual
                ' extension alone; the result of clearing is not checked.
                result = Innovaphone_ChangeUserObject(sVirtualNumber, Innovaphone_UserAttribute.HardWareID, new_HardWareID)

            Else
                'Mawi-PKey ablegen und Casio-PKeys anmelden
                Call Innovaphone_ChangeUserObject(sVirtualNumber, Innovaphone_UserAttribute.HardWareID, "")
                ' Mirror of check-in: the virtual extension is cleared, unchecked, before the room
                ' extension receives the id.
                result = Innovaphone_ChangeUserObject(sRoom_Number, Innovaphone_UserAttribute.HardWareID, new_HardWareID)

            End If
            Return result
        Catch ex As Exception
            Log.LogError(ex, "Innovaphone_HardWareID", True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Routine to Change the HotelFilter
    ''' </summary>
    Friend Function Innovaphone_HotelFilter(ByVal sDestination_Number As String, ByVal NewDescription As String, ByVal sFilterName As String, SuppressNameChange As Boolean) As Boolean
        Try
            ' Names change only when neither the instance flag nor the per-call flag asks for
            ' suppression.
            If m_suppressnamechange = False And Not SuppressNameChange Then
                Call Innovaphone_ChangeUserObject(sDestination_Number, Innovaphone_UserAttribute.LongName, NewDescription)
                Call Innovaphone_ChangeUserObject(sDestination_Number, Innovaphone_UserAttribute.Name, NewDescription)
            End If
            ' cd-filter receives the same filter name without a result check; only the filter
            ' write decides the return value.
            Innovaphone_ChangeUserObject(sDestination_Number, Innovaphone_UserAttribute.DivertFilter, sFilterName)
            Return Innovaphone_ChangeUserObject(sDestination_Number, Innovaphone_UserAttribute.Filter, sFilterName)

        Catch ex As Exception
            Log.LogError(ex, "Innovaphone_HotelFilter", True)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Same as the four-argument version with per-call suppression off; the call is logged after it
    ''' runs, whatever its result.
    ''' </summary>
    Friend Function Innovaphone_HotelFilter(ByVal sDestination_Number As String, ByVal NewDescription As String, ByVal sFilterName As String) As Boolean
        Dim ret As Boolean = False
        ret = Innovaphone_HotelFilter(sDestination_Number, NewDescription, sFilterName, False)
        Log.LogMsg("Innovaphone_HotelFilter: Num: " & sDestination_Number & ", Desc: " & NewDescription & ", Filter: " & sFilterName)

        Return ret
    End Function

    'to Change the Object-Value of a Innovaphone-Object
    Private Function Innovaphone_ChangeUserObject(ByVal sDestNumber As String, ByVal sAttribute As String, ByVal sNewValue As String) As Boolean
        ' Every call opens and closes its own session, so setting three attributes costs three
        ' logins and three user searches.
        Dim ProcessStep As String = String.Empty
        Dim pbx As Innovaphone_SOAP.Innovaphone1.pbx = Nothing
        Dim session_h As Integer
        Try
            Dim pbxUserInfo As Innovaphone_SOAP.Innovaphone1.UserInfo
            Dim userNode As XmlNode
            Dim modifyXml As String

            ' Create_PBX_connection fills session_h through ByRef, and the same handle is later
            ' passed to End_PBX_connection.
            pbx = Create_PBX_connection(session_h)

            If pbx Is Nothing Then
                Return False
            End If
            ProcessStep = "finduser"
            ' An exception inside getuser_by_number, such as indexing an empty page, is not caught
            ' there; it lands in the catch below, which ends the session.
            pbxUserInfo = getuser_by_number(pbx, sDestNumber)


            ' If no extension matches, nothing is sent, the session is ended below and the function
            ' returns the Boolean default, False.
            If Not pbxUserInfo Is Nothing Then

                ProcessStep = "get xml"
                Dim xmlDoc As New XmlDocument()
                ' With no resolver, LoadXml fetches no external DTD or entity.
                xmlDoc.XmlResolver = Nothing
                Dim nsManager As XmlNamespaceManager
                Dim showReply As String

                ' SecurityElement.Escape turns quotes, ampersands and angle brackets in the cn
                ' into entities so they cannot end the attribute value.
                Dim showXml As String = "<show><user cn=" & DoubleQuote & System.Security.SecurityElement.Escape(pbxUserInfo.cn) & DoubleQuote & "/></show>"
                'Get XML:
                showReply = pbx.Admin(showXml)
                ' Wrapping gives the reply a single root whose default namespace applies to every
                ' unprefixed element inside it, which is why the XPath below must map the data
                ' prefix to the same URI.
                showReply = "<root xmlns=""http://www.localnamespace.org"">" & showReply & "</root>"

                xmlDoc.LoadXml(showReply)
                'Use of Namespace in XPath
                nsManager = New XmlNamespaceManager(xmlDoc.NameTable)
                nsManager.AddNamespace("data", "http://www.localnamespace.org")
                'Now the XML-Document is selected. Now we have to change the Attributes:
                userNode = xmlDoc.SelectSingleNode("//data:root/data:show/data:user", nsManager)

                ProcessStep = "change attribut"
                ' An existing attribute is overwritten in place; otherwise a new attribute with no
                ' namespace is added. If the reply holds no show/user element, userNode is
                ' Nothing, and the failure is logged under the "change attribut" step and returns
                ' False.
                Dim docAttrNode As XmlAttribute = userNode.Attributes(sAttribute)
                If Not docAttrNode Is Nothing Then
                    docAttrNode.InnerText = sNewValue
                Else
                    Dim docAttr As XmlNode
                    docAttr = xmlDoc.CreateNode(XmlNodeType.Attribute, sAttribute, "")
                    docAttr.Value = sNewValue
                    userNode.Attributes.SetNamedItem(docAttr)
                End If
                'The new UserObject is written now to the XML-Document:
                ProcessStep = "send xml"
                ' Only the edited user element is sent back, wrapped in a modify command.
                modifyXml = "<modify>" & userNode.OuterXml & "</modify>"
                Dim respModify As String

                'Send XML:
                respModify = pbx.Admin(modifyXml)
                ProcessStep = "end session"
                ' The session ends before the reply is judged, so both result branches return
                ' without further cleanup.
                End_PBX_connection(pbx, session_h)

                If gisDebug Then
                    Log.LogMsg(String.Format("ModifyXML:'{0}' Answer:'{1}'", modifyXml, respModify))
                End If
                ' Success means the reply contains "ok" anywhere, in any case; InStr returns 0
                ' when it does not.
                If InStr(LCase(respModify), "ok", CompareMethod.Text) > 0 Then
                    Return True
                Else
                    Log.LogMsg("Get Error from Innovaphone while changing User-Object:" & respModify)
                    Return False
                End If
            End If
            End_PBX_connection(pbx, session_h)

        Catch ex As Exception
            Log.LogError(ex, "Innovaphone_ChangeUserObject Step:" & ProcessStep, True)
            If Not pbx Is Nothing Then End_PBX_connection(pbx, session_h)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Errors while ending are logged and swallowed, so callers always go on to their own return.
    ''' </summary>
    Private Sub End_PBX_connection(ByRef pbx As Innovaphone_SOAP.Innovaphone1.pbx, ByRef session_h As Integer)
        Try
            pbx.End(session_h)

        Catch ex As Exception
            Log.LogError(ex, "End_PBX_connection", True)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a ready connection and, through session_h, the handle for End_PBX_connection. On any
    ''' failure it logs the step and returns Nothing, and callers then return False without ending a
    ''' session.
    ''' </summary>
    Private Function Create_PBX_connection(ByRef session_h As Integer) As Innovaphone_SOAP.Innovaphone1.pbx
        Dim ProcessStep As String = String.Empty
        Try
            'Create Webservice:
            Dim pbx As Innovaphone_SOAP.Innovaphone1.pbx
            Dim key As Integer
            ProcessStep = "Create HTTP Connection"
            pbx = New Innovaphone_SOAP.Innovaphone1.pbx
            ' The stored address is inserted verbatim into a plain HTTP URL, so it may carry a
            ' port as well.
            pbx.Url = "http://" & m_InnovaphoneIP & "/PBX0/user.soap"
            pbx.Credentials = New System.Net.NetworkCredential(m_Innovaphone_AdminUser, m_Innovaphone_Passwd)

            'create Session
            ProcessStep = "initalize session"
            ' Opens a session for the admin user under m_ModifyApplication; the key output is not
            ' used afterwards.
            session_h = pbx.Initialize(m_Innovaphone_AdminUser, m_ModifyApplication, True, True, key)


            ProcessStep = "initalize user"
            ' Binds the session to the admin user, after which FindUser and Admin calls can run on
            ' it.
            pbx.UserInitialize(session_h, m_Innovaphone_AdminUser, False)
            Return pbx
        Catch ex As Exception
            Log.LogError(ex, "Create_PBX_connection Step:" & ProcessStep, True)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the first user whose e164 equals number exactly, scanning pages of up to 100, or
    ''' logs and returns Nothing when the listing ends without a match.
    ''' </summary>
    Private Function getuser_by_number(ByRef pbx As Innovaphone_SOAP.Innovaphone1.pbx, ByVal number As String) As Innovaphone_SOAP.Innovaphone1.UserInfo
        Const userFilter As String = "User"
        Dim nonblock As Boolean
        Dim returnValue As Innovaphone_SOAP.Innovaphone1.UserInfo = Nothing
        Dim foundPhoneNum As Boolean
        foundPhoneNum = False

        Dim NewPageBoundary As String = String.Empty
        Dim firstHit As Boolean = False


        If m_isdebug Then
            Log.LogMsg("Begin search for Extension:" & number)

        End If
        Dim pbxUserInfo() As Innovaphone_SOAP.Innovaphone1.UserInfo = pbx.FindUser(userFilter, "", "", "", 100, nonblock)
        While Not foundPhoneNum
            For ctr As Integer = pbxUserInfo.GetLowerBound(0) To pbxUserInfo.GetUpperBound(0)
                'If check not yet performed:
                If Not firstHit Then
                    NewPageBoundary = pbxUserInfo(0).cn
                    firstHit = True
                ElseIf pbxUserInfo(0).cn = NewPageBoundary And ctr = 0 Then
                    If m_isdebug Then
                        Log.LogMsg("Found duplicate CN (" & NewPageBoundary & "): Aborting search")

                    End If
                    Exit While
                End If

                If m_isdebug Then
                    Log.LogMsg("pbxUserinfo(" & ctr.ToString & ").e164:" & pbxUserInfo(ctr).e164)

                End If
                ' Plain string equality is used, so "0123" does not match "123", and the first
                ' match wins.
                If pbxUserInfo(ctr).e164 = number Then
                    returnValue = pbxUserInfo(ctr)
                    foundPhoneNum = True
                    Exit For
                End If
            Next
            'Prepare that maybe further objects should be fetched.
            If Not foundPhoneNum Then
                Dim lastEntry As String
                Dim firstEntry As String
                lastEntry = pbxUserInfo(pbxUserInfo.GetUpperBound(0)).cn
                firstEntry = pbxUserInfo(0).cn
                ' The request restarts at the last cn read. An empty reply makes pbxUserInfo(0)
                ' throw, and the exception reaches the caller's handler.
                pbxUserInfo = pbx.FindUser(userFilter, lastEntry, "", "", 100, nonblock)
                ' As in the download loop, a page that starts with the same cn as the previous one
                ' ends the search without a match.
                If firstEntry = pbxUserInfo(0).cn Then
                    'we most probably reached the end, because the next record was equal to our sorting row

                    Exit While
                End If
            End If
        End While

        If foundPhoneNum Then
            Return returnValue
        Else
            Log.LogMsg("clsInnovaphoneSoap::getuser_by_number:No Extension found with number " & number)
            Return Nothing
        End If
    End Function
End Class
