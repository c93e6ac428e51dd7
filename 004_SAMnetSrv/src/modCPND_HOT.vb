' Keeps extension (Nebenstelle) records in the org00 table in step with extension numbers and
' names reported through CPND, and works out the per-customer (Mandant) default settings that new
' extensions are created from. getDEfaultNST_settings builds one STRUCT_DEFNST per customer id
' from System configuration keys. get_DefaultExtensionForMandant picks one of those from the
' module-wide DEFAULT_EXTENSION array, and CPND_SetExtension uses it to insert or update org00
' rows through a SqlDataAdapter and SqlCommandBuilder. Decimal configuration values are normalised
' using the separators read from the Windows profile section "intl". checkCheckinOut_Pending
' separately reports whether a check-in/out flag in tbl_cfg is still younger than a timeout.
Imports System.Data.SqlClient
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Runtime.InteropServices

Module modCPND_HOT
    ''' <summary>
    ''' Highest index of STRUCT_DEFNST.org; def_org1 to def_org20 are read into indices 1 to 20.
    ''' </summary>
    Const MAX_ORGANZ As Long = 20

    ''' <summary>
    ''' ANSI profile reader used by GetWinIniWert; it returns the number of characters copied into
    ''' the caller's preallocated buffer.
    ''' </summary>
    Private Declare Function GetProfileString Lib "kernel32" Alias "GetProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer) As Integer

    ''' <summary>
    ''' Default values for a newly created extension, one instance per customer, filled by
    ''' getdefaultnstSettingMandant and read by CPND_SetExtension.
    ''' </summary>
    Friend Structure STRUCT_DEFNST
        Dim nbstnam As String
        Dim codenam As String
        Dim altNST As String
        Dim nstbem As String
        Dim memo As String
        Dim noncdr As Boolean
        Dim prtcdr As Boolean
        Dim numsp As Boolean
        Dim detail As Boolean
        Dim charge As Decimal
        Dim acshide As Boolean
        Dim hotel As Boolean
        Dim statakt As Boolean
        Dim statreq As Boolean
        Dim nstlimit As Decimal
        Dim orgfeld() As String
        ''' <summary>
        ''' Indices 1 to MAX_ORGANZ hold default ids for the org01..org20 tables and index 0 is left
        ''' unused; a configured -1 is stored as 0.
        ''' </summary>
        Dim org() As Integer
        Dim appid As Integer
        Dim kstnum As String
        Dim defCheckin As Boolean
        Dim cpndflag As Boolean
        Dim MandantID As Integer
    End Structure


    ''' <summary>
    ''' gibt true zurück, falls irgendein checkinout in verarbeitung ist und nicht zu alt ist
    ''' </summary>
    ''' <param name="CheckinOutTimeout">Sekunden, die vergangen sein müssen, dass checkin auch als beendet gilt</param>
    ''' <returns>true, falls irgendein checkinout in verarbeitung ist und zeitraum noch nicht abgelaufen ist</returns>
    ''' <remarks></remarks>
    Public Function checkCheckinOut_Pending(ByVal CheckinOutTimeout As Integer) As Boolean
        Dim cnt As Long
        ' Starts as True, so if an exception is caught the function still reports a pending
        ' check-in/out.
        Dim RetVal As Boolean = True
        Try
            Dim referenceTime As DateTime
            Dim maxdt As String
            Dim rdr As SqlDataReader

            ' Aggregates all System keywords matching CHECKINOUT_PROCESSING_%, so one row comes
            ' back with the count and the highest stored value.
            Dim sql As String = "SELECT count(*) as anz, max(fld_value) as max from tbl_cfg where fld_section = 'System' " & _
               "and fld_keyword like 'CHECKINOUT_PROCESSING_%'"
            rdr = evtanexDB.ExecuteReader(sql, CommandType.Text, 30)
            If rdr Is Nothing Then
                cnt = 0
                maxdt = 0
            ElseIf rdr.HasRows Then
                rdr.Read()
                cnt = Val(evtanexDB.GetColumnVal(rdr, "anz", 0))
                maxdt = Val(evtanexDB.GetColumnVal(rdr, "max", 0))
                evtanexDB.CloseReader()
            Else
                cnt = 0
                maxdt = 0
            End If
            evtanexDB.CloseReader()
            ' No matching flag rows means nothing is pending, whatever the timeout.
            If cnt = 0 Then RetVal = False : GoTo exit_function
            ' An empty value falls back to Now, giving an age of zero seconds.
            If Len(maxdt) Then referenceTime = evtanexDB.SQLtoDate(maxdt) Else referenceTime = Now
            ' Absolute difference, so a timestamp in the future counts by its distance too; with a
            ' timeout of 300, a value 240 s old keeps True and one 360 s old gives False.
            If Math.Abs(DateDiff("s", referenceTime, Now)) >= CheckinOutTimeout Then RetVal = False


        Catch ex As Exception
            LogError(ex, "checkCheckinOut_Pending", False)
        End Try
exit_function:

        Return RetVal
    End Function


    ''' <summary>
    ''' Setzt die Nebenstellendaten für eine Nebenstelle welche über das CPND-Feature gemeldet wurde.
    ''' </summary>
    ''' <param name="strExtNum">Nummer der Nebenstelle.</param>
    ''' <param name="strExtNam">Name der Nebenstelle.</param>
    ''' <param name="iSttID">Standort welchem die Nebenstelle zugeordent wird.</param>
    ''' <returns>Rückgabewert true wenn alles in Ordnung ist, sonst false.</returns>
    ''' <remarks></remarks>
    Public Function CPND_SetExtension(ByVal strExtNum As String, ByVal strExtNam As String, ByVal iSttID As Integer, Optional ByVal CustomerID As Integer = -1) As Boolean

        Dim dt As New DataTable
        Dim Row As DataRow
        Dim selAdap As SqlDataAdapter = Nothing
        Dim sqlComBuild As SqlCommandBuilder
        Dim sqlConn As SqlConnection = Nothing
        Dim DefNst As STRUCT_DEFNST
        Dim idx As Integer
        Dim id As Long
        Dim strTimestamp As String
        Dim strNote As String
        Dim strFieldName As String
        Dim sqlRead As SqlDataReader
        Dim step_ As String = String.Empty
        Dim strSearchExtNum As String
        Dim siteColumn As String
        Dim varModifiedBy As String
        Dim varModifiedDescription As String
        Dim orgRowCount As Integer
        Try
            step_ = "SQL generieren"
            ' Site column name from the two-digit site table id, e.g. gSiteTableID 3 gives
            ' "ORG03"; it filters the search here and is filled on new rows below.
            siteColumn = "ORG" & gSiteTableID.ToString("00")

            ' Rows with autcod = 1 are excluded, so such rows are never updated and a new row is
            ' added beside them.
            strSearchExtNum = "select * from org00 where orgnum=@orgnum and isnull(autcod,0)<>1" + _
                        " and " & siteColumn & "=" & iSttID
            ' With the default -1 the search covers extensions of every customer.
            If CustomerID <> -1 Then
                ' only entries for the given customer
                strSearchExtNum = strSearchExtNum & " and org00.fld_customerid =" & CustomerID
            End If

            step_ = "get connection"
            sqlConn = evtanexDB.GetSqlConnection
            If sqlConn Is Nothing Then
                LogError(evtanexDB.GetLastError, "CPND_SetExtension - Connection", True)
                Return False
            End If

            step_ = "get dataadapter"
            selAdap = New SqlDataAdapter()

            step_ = "generate select-command"
            selAdap.SelectCommand = New SqlCommand(strSearchExtNum)
            ' The extension number is passed as a parameter; a Nothing value is sent as an empty
            ' string.
            selAdap.SelectCommand.Parameters.AddWithValue("@orgnum", If(strExtNum, String.Empty))

            step_ = "set connection to select-command"
            selAdap.SelectCommand.Connection = sqlConn

            step_ = "command-builder"
            ' The builder derives the INSERT and UPDATE commands from this select, which
            ' selAdap.Update uses at the end.
            sqlComBuild = New SqlCommandBuilder(selAdap)

            step_ = "fill"
            selAdap.Fill(dt)

            step_ = "fillschema"
            ' Loading the schema after the data supplies the MaxLength of each column, which all
            ' the Left truncations below rely on.
            selAdap.FillSchema(dt, SchemaType.Mapped)

            ' CustomerID -1 matches no entry unless some entry carries MandantID -1, so such calls
            ' normally get the first default entry.
            DefNst = get_DefaultExtensionForMandant(CustomerID)

            ' Wenn kein Name (Bezeichnung) für die Nebenstelle übergeben wurde, wird der Name der Defaultnebenstelle eingesetzt.
            If strExtNam Is Nothing Then strExtNam = String.Empty
            ' A missing or empty name is replaced by the default extension name of the chosen
            ' customer.
            If strExtNam.Length = 0 Then strExtNam = DefNst.nbstnam

            varModifiedBy = "CPND Abgleich"
            strTimestamp = Date.Now.ToLongDateString() & _
                                " " & Date.Now.ToLongTimeString
            varModifiedDescription = "Abgleich erfolgreich um " & strTimestamp

            If dt.Rows.Count > 0 Then
                For orgRowCount = 0 To dt.Rows.Count - 1
                    ' Rows whose cpndnup flag is set keep their name and status; only the other
                    ' matching rows take the reported name and a fresh timestamp.
                    If dt.Rows(orgRowCount)("cpndnup") = False Then
                        dt.Rows(orgRowCount)("OrgNam") = Left(strExtNam, dt.Columns("orgnam").MaxLength)
                        dt.Rows(orgRowCount)("orgupdate") = Now
                        dt.Rows(orgRowCount)("usrnam") = varModifiedBy
                        dt.Rows(orgRowCount)("cpndstatus") = Left(varModifiedDescription, dt.Columns("cpndstatus").MaxLength)
                    End If
                Next
                ' This message is logged even when every matching row was skipped.
                LogMsg(LogCat.LOG_MSG, "Nebenstelle von CPND Import aktualisiert! Nebenstelle: " & strExtNum & " " & strExtNam)

            Else

                'Nebenstelle ist nicht vorhanden und wird nun angelegt
                step_ = "Nebenstelle anlegen"

                strNote = "Automatisch angelegt von CPND Abgleich am: " & strTimestamp
                ' No matching row exists, so a complete new row is built from the customer's
                ' defaults and added before Update inserts it.
                Row = dt.NewRow

                Row("orgnum") = Left(strExtNum, dt.Columns("orgnum").MaxLength)
                Row("orgnam") = Left(strExtNam, dt.Columns("orgnam").MaxLength)
                Row("altnst") = Left(DefNst.altNST, dt.Columns("altnst").MaxLength)
                Row("nstbem") = Left(DefNst.nstbem, dt.Columns("nstbem").MaxLength)
                Row("nstmemo") = strNote
                Row("noncdr") = DefNst.noncdr
                Row("prtcdr") = DefNst.prtcdr
                Row("numsp") = DefNst.numsp
                Row("detail") = DefNst.detail

                ' Version strings are compared as text, character by character.
                If gDBVersion < "5.01" Then
                    Row("acshide") = DefNst.acshide
                End If
                Row("hotel") = DefNst.hotel
                Row("charge") = DefNst.charge
                Row("autcod") = False
                Row("cpndnup") = False

                step_ = "anlegen Hotel"
                ' Hotel state columns are set only when getHotLiz returns True; otherwise the row
                ' leaves them unset.
                If getHotLiz() Then
                    ' Without a default check-in step the extension is checked in at once and gets
                    ' the default limit; otherwise it is only marked active and awaits a check-in
                    ' request.
                    If DefNst.defCheckin = False Then
                        'Wenn kein Hotel Checkin vorhanden ist dann
                        'gleich einchecken
                        Row("statakt") = True
                        Row("statreq") = True
                        Row("nstlimit") = DefNst.nstlimit
                    Else
                        Row("statakt") = True
                        Row("statreq") = False
                    End If
                End If

                Row("orgcreate") = Now
                Row("orgupdate") = Now

                Row("usrnam") = "CPND Abgleich"
                Row("appid") = DefNst.appid

                Row("cpndstatus") = Left(varModifiedDescription, dt.Columns("cpndstatus").MaxLength)

                ' fld_customerid is set only from version 4.01.00 on; for CustomerID -1 the
                ' smallest customer id is used.
                If gDBVersion >= "4.01.00" Then
                    'Mandant
                    If CustomerID = -1 Then
                        Row("fld_customerid") = get_defaultMandantID()

                    Else
                        Row("fld_customerid") = CustomerID
                    End If
                End If


                'Freifelder ...
                step_ = "Anlegen orgfeld"
                ' Free fields orgfeld00..orgfeld09 take the configured def_feld1..def_feld10
                ' values, truncated to the column length.
                For idx = 0 To 9
                    strFieldName = "orgfeld" & Format(idx, "00")
                    Row(strFieldName) = Left(DefNst.orgfeld(idx), dt.Columns(strFieldName).MaxLength)
                Next

                'Standorte einsetzen ...
                step_ = "Anlegen Standort"
                ' Only org01..org10 are filled here, although the defaults hold up to MAX_ORGANZ
                ' entries.
                For idx = 1 To 10
                    id = DefNst.org(idx)
                    If id <> -1 Then
                        'Standort muss in der entspechenden Tabelle vorhanden sein ...
                        Try
                            strSearchExtNum = "Select * from org" & Format(idx, "00") & " where id=" & id
                            sqlRead = evtanexDB.ExecuteReader(strSearchExtNum, CommandType.Text, 30)
                            ' The default id is copied only if it exists in its orgNN table; an
                            ' unknown id leaves the column DBNull, and lookup errors are swallowed
                            ' so the row is still created.
                            If sqlRead.Read() Then
                                Row("org" & Format(idx, "00")) = evtanexDB.GetColumnVal(sqlRead, "ID", DBNull.Value)
                            Else
                                Row("org" & Format(idx, "00")) = DBNull.Value
                            End If
                        Catch ex As Exception
                        Finally
                            evtanexDB.CloseReader()
                        End Try
                    End If
                Next

                step_ = "standortzuordnung"
                ' This runs after the org loop, so when the site column is one of org01..org10 the
                ' reported site id overwrites that default.
                If iSttID <> 0 And siteColumn <> "" Then
                    Row(siteColumn) = iSttID
                End If

                LogMsg(LogCat.LOG_MSG, "Nebenstelle automatisch angelegt von CPND Import! Nebenstelle: " & strExtNum & " " & strExtNam)
                dt.Rows.Add(Row)

            End If

            ' Writes the inserted or changed rows back; unchanged rows produce no command.
            selAdap.Update(dt)
            selAdap.Dispose()
            sqlConn.Close()
            Return True
        Catch ex As Exception
            ' step_ names the last stage reached, so the log shows where creation or update failed
            ' along with the input values.
            LogError(ex, "CPND_SetExtension Schritt:" & step_ & " Params: strExtnum:" & strExtNum & " strExtNam:" & strExtNam & " iSttID:" & iSttID, False)
            If selAdap IsNot Nothing Then selAdap.Dispose()
            If sqlConn IsNot Nothing Then sqlConn.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' gibt für jeden Mandanten die Standardsettings der Nebenstelle zurück
    ''' </summary>
    ''' <returns>A STRUCT_DEFNST array holding the definitions for each customer</returns>
    ''' <remarks></remarks>
    Friend Function getDEfaultNST_settings() As STRUCT_DEFNST()
        ' Settings are collected in an ArrayList first and copied into a typed array afterwards.
        Dim CustomerSettings As Collections.ArrayList
        Dim CurCustomerSetting As STRUCT_DEFNST
        Dim mandantids As Integer()
        Dim idx As Integer
        Dim idx1 As Integer
        Dim retSettings As STRUCT_DEFNST()

        CustomerSettings = New Collections.ArrayList

        ' get_mandantids returns at least one element (0 when no customer exists), so one setting
        ' per returned id is always produced.
        mandantids = get_mandantids()
        For idx = 0 To mandantids.GetLength(0) - 1
            CurCustomerSetting = getdefaultnstSettingMandant(mandantids(idx))
            CustomerSettings.Add(CurCustomerSetting)
        Next

        If CustomerSettings.Count > 0 Then
            'ret Settings in correct array-format
            ReDim retSettings(CustomerSettings.Count - 1)
            For idx1 = 0 To CustomerSettings.Count - 1
                retSettings(idx1) = CType(CustomerSettings(idx1), STRUCT_DEFNST)

            Next

        Else
            ' Returns a single default-valued entry when no setting was collected.
            ReDim retSettings(0)
        End If
        Return retSettings

    End Function
    ''' <summary>
    ''' Defaultnebenstellensetttings für einen Mandanten eruieren
    ''' </summary>
    ''' <param name="Mandant">ID of Mandant, setting fetched for. if -1 default Mandant used</param>
    ''' <returns>A Struct holding all defaultsettings for given customer</returns>
    ''' <remarks></remarks>
    Private Function getdefaultnstSettingMandant(ByVal Mandant As Integer) As STRUCT_DEFNST
        Dim RetValue As STRUCT_DEFNST
        Dim valueText As String
        Dim idx1 As Integer
        Dim idx2 As Integer

        ' MandantID is set before the reads, so even after an error the entry can still be found
        ' by get_DefaultExtensionForMandant.
        RetValue = New STRUCT_DEFNST
        RetValue.MandantID = Mandant
        Try

            ' Flag values are converted to an integer and then to Boolean, so 0 gives False and
            ' any other number True.
            RetValue.acshide = CInt(evtanexDB.ReadCfg("System", "def_ACSNotVisible", False, -1, Mandant))
            RetValue.altNST = evtanexDB.ReadCfg("System", "def_alternativnummer", "", -1, Mandant)
            RetValue.appid = Val(evtanexDB.ReadCfg("System", "def_appid", "-1", -1, Mandant))
            RetValue.codenam = evtanexDB.ReadCfg("System", "def_nebenstellennameCode", "Code", -1, Mandant)
            RetValue.nbstnam = evtanexDB.ReadCfg("System", "def_nebenstellenname", "Nebenstelle", -1, Mandant)

            RetValue.defCheckin = CInt(evtanexDB.ReadCfg("System", "def_HotelCheckInOut", False, -1, Mandant))
            RetValue.detail = CInt(evtanexDB.ReadCfg("System", "def_detail", True, -1, Mandant))
            RetValue.hotel = CInt(evtanexDB.ReadCfg("System", "def_Hotel", False, -1, Mandant))
            RetValue.memo = evtanexDB.ReadCfg("System", "def_memo", "Automatisch angelegt am: %DATETIME%", -1, Mandant)

            RetValue.noncdr = CInt(evtanexDB.ReadCfg("System", "def_gebuehrenerfassung", True, -1, Mandant))
            RetValue.nstbem = evtanexDB.ReadCfg("System", "def_bemerkung", "Bitte Konfig. überprüfen", -1, Mandant)
            RetValue.numsp = CInt(evtanexDB.ReadCfg("System", "def_nummer", True, -1, Mandant))
            RetValue.prtcdr = CInt(evtanexDB.ReadCfg("System", "def_direktdruck", False, -1, Mandant))

            RetValue.kstnum = evtanexDB.ReadCfg("System", "def_kstnum", "", -1, Mandant)
            RetValue.cpndflag = evtanexDB.ReadCfg("System", "def_CPNDFlag", False, -1, Mandant)

            ' The default factor is built with the system decimal separator, e.g. sDecimal ","
            ' gives "0,07674"; a comma is then normalised so Val, which only accepts ".", reads
            ' 0.07674.
            valueText = CStr(evtanexDB.ReadCfg("System", "def_faktor", "0" & GetWinIniWert("intl", "sdecimal", ".") & "07674", -1, Mandant))
            If valueText.IndexOf(",") <> -1 Then valueText = US_Num_Format(valueText)
            RetValue.charge = CDec(Val(valueText))

            valueText = CStr(evtanexDB.ReadCfg("System", "def_HotelLimit", 0, -1, Mandant))
            If valueText.IndexOf(",") <> -1 Then valueText = US_Num_Format(valueText)
            RetValue.nstlimit = CDec(Val(valueText))

            ' ReDim to MAX_ORGANZ gives 21 elements (0 to 20) so the loop can use table numbers 1
            ' to 20 directly as indices.
            ReDim RetValue.org(MAX_ORGANZ)
            For idx1 = 1 To MAX_ORGANZ
                RetValue.org(idx1) = CInt(Val(evtanexDB.ReadCfg("System", "def_org" & idx1.ToString, "0", -1, Mandant)))
                ' A configured -1 is stored as 0.
                If RetValue.org(idx1) = -1 Then RetValue.org(idx1) = 0
            Next

            ' If an exception occurs before these ReDims, the org or orgfeld arrays stay Nothing
            ' in the returned structure.
            ReDim RetValue.orgfeld(0 To 9)
            For idx2 = 0 To 9
                RetValue.orgfeld(idx2) = evtanexDB.ReadCfg("System", "def_feld" & (idx2 + 1).ToString, "", -1, Mandant)
            Next

        Catch ex As Exception
            LogError(ex, "getDefaultNstSettingMandant", True)
        End Try
        Return RetValue
    End Function
    ''' <summary>
    ''' Empty section or keyword returns "" without calling the API; otherwise the profile value or
    ''' the trimmed default is returned.
    ''' </summary>
    Private Function GetWinIniWert(ByVal sektion As String, ByVal KeyWord As String, ByVal [default] As String) As String
        Dim buffer, retval As String
        Dim length As Integer

        If sektion = "" Then Return ""
        If KeyWord = "" Then Return ""
        '.. /* check parameters */
        buffer = Space(80)
        length = GetProfileString(sektion, KeyWord, [default], buffer, 80)
        If length = 0 Then
            retval = [default].Trim
        Else
            buffer = buffer.Trim
            ' After Trim removes the trailing padding spaces, the terminating null is the last
            ' character, e.g. "," & null & 78 spaces becomes "," & null and then ",".
            If Right(buffer, 1) = vbNullChar Then
                buffer = Left(buffer, Len(buffer) - 1)
            End If
            retval = buffer.Trim
        End If
        Return (retval)
    End Function
    ''' <summary>
    ''' Rewrites a number to use "." as decimal separator and drops thousand separators so that Val
    ''' can parse it.
    ''' </summary>
    Private Function US_Num_Format(ByVal numText As String) As String
        Dim ret As String
        Dim character As String
        Dim Decsep As Char
        Dim Tousep As Char

        ret = ""
        '.. /* check parameters */
        If GetWinIniWert("intl", "sDecimal", ",") <> "." Then
            Decsep = CChar(GetWinIniWert("intl", "sDecimal", ","))
            ' If sThousand is missing both separators become ",", and the Decsep case matches
            ' first, so a comma still turns into ".".
            Tousep = CChar(GetWinIniWert("intl", "sThousand", ","))
        Else
            Decsep = ","c
            Tousep = "."c
        End If

        For i As Integer = 1 To numText.Length
            character = Mid(numText, i, 1)
            ' The thousand separator case is empty, which drops that character from the result.
            Select Case character
                Case Decsep
                    ret = ret & "."
                Case Tousep
                Case Else
                    ret = ret & Mid(numText, i, 1)
            End Select
        Next

        Return ret

    End Function
    ''' <summary>
    ''' alle vorhandenen Mandanten zurückgeben
    ''' </summary>
    ''' <returns>an Array filled with all mandantids</returns>
    ''' <remarks></remarks>
    Private Function get_mandantids() As Integer()
        ' Preallocated with one element that stays 0 when no ids are read.
        Dim retval(0) As Integer
        Dim rdr As SqlDataReader
        Dim ids As Collections.ArrayList
        ids = New Collections.ArrayList
        Try
            Dim SQL As String
            SQL = "SELECT id from tbl_customer"
            rdr = evtanexDB.ExecuteReader(SQL, CommandType.Text)

            ' If reading fails partway, the ids read so far are still returned.
            While rdr.Read
                ids.Add(evtanexDB.GetColumnVal(rdr, "id", 0))
            End While

            evtanexDB.CloseReader()
        Catch ex As Exception
            LogError(ex, "get_mandatids - reader", True)
        Finally
            evtanexDB.CloseReader()
        End Try

        Try
            If ids.Count > 0 Then
                ReDim retval(ids.Count - 1)
                Dim idx As Integer
                For idx = 0 To ids.Count - 1
                    retval(idx) = CInt(ids(idx))
                Next
            Else
                ReDim retval(0)
            End If
        Catch ex As Exception
            LogError(ex, "geT_mandantids - retval", True)
        End Try
        Return retval

    End Function
    ''' <summary>
    ''' Zero means not yet loaded; once the smallest customer id is found it is kept for the rest of
    ''' the process.
    ''' </summary>
    Private cachedDefaultMandantID As Long
    ''' <summary>
    ''' Linear search by MandantID; with no match the first DEFAULT_EXTENSION entry is used.
    ''' </summary>
    Private Function get_DefaultExtensionForMandant(ByVal MandantID As Long) As STRUCT_DEFNST
        Dim idx As Integer
        For idx = 0 To DEFAULT_EXTENSION.Length - 1
            If DEFAULT_EXTENSION(idx).MandantID = MandantID Then
                Return DEFAULT_EXTENSION(idx)
            End If
        Next
        LogMsg(LogCat.LOG_MSG, "No Default-Extension found for this Customer, using first Default-Extension!")
        Return DEFAULT_EXTENSION(0)
    End Function

    Public Function get_defaultMandantID() As Long
        Dim RetValue As Long
        Dim rdr As SqlDataReader
        Try
            ' If the lookup yields 0, the cache stays unset and the query runs again on the next
            ' call.
            If cachedDefaultMandantID = 0 Then
                rdr = evtanexDB.ExecuteReader("SELECT min(id) as MinID FROM tbl_customer", CommandType.Text, 30)
                If rdr.Read Then cachedDefaultMandantID = CLng(evtanexDB.GetColumnVal(rdr, "MinID", 0))
            End If
            RetValue = cachedDefaultMandantID

        Catch ex As Exception
            LogError(ex, "get_defaultMandantID", False)
        Finally
            ' The reader is closed even when the cached value was used and no query ran.
            evtanexDB.CloseReader()
        End Try
        Return RetValue
    End Function
End Module
