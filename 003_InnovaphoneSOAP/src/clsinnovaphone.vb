' Keeps a telephone system's extensions in step with a SQL Server database over SOAP, one pass per
' configured site. The constructor opens the shared database connection and reads the sync
' settings and the database version. INIT then loads every qualifying site into m_standort and
' sets initdone; every public worker returns at once while initdone is False. makeCPND pushes or
' pulls the extension directory on an hourly, daily or manual trigger. The three makeHotCheckInOut
' methods turn pending status requests in org00 into filter or directory changes, using a
' clsInnovaphoneSoap client built per site, and report back through the rows, the log and the two
' events.
Imports ADODB

Public Class clsInnovaphone

    Const Password_Default = "<DB_PASSWORD>"
    ''' <summary>
    ''' Compared with CPNDCONF.Direction in makeCPND; a stored value matching neither member makes
    ''' makeCPND do nothing for a site beyond logging and raising the event.
    ''' </summary>
    Private Enum EnumCPNDDir
        EnumDirDownload = 0
        EnumdirUpload = 1
    End Enum


    ''' <summary>
    ''' One site's connection data, filter names and code prefix, filled once per STT row by INIT
    ''' and read by every worker; passwd holds the value after MakeScrambleUnDo.
    ''' </summary>
    Private Structure standort_config
        Dim ORGID As Integer
        Dim STTID As Integer
        Dim serveradr As String
        Dim user As String
        Dim passwd As String
        Dim CODE_Prefix As String
        Dim CheckinFilter As String
        Dim CheckOutFilter As String

    End Structure

    Public Lock As New Object
    Private initdone As Boolean = False
    ''' <summary>
    ''' Set through TerminateProgram and read only between directory entries during a download, so
    ''' uploads and hotel passes are not stopped by it.
    ''' </summary>
    Private m_terminate As Boolean
    Private m_Dbversion As String
    Private m_hardwareidfeld As String
    Private m_suppressnamechange As Boolean
    ''' <summary>
    ''' One entry per site row found by INIT; it stays Nothing when none was found, which is why
    ''' every loop over it sits behind the initdone check.
    ''' </summary>
    Private m_standort() As standort_config

    ''' <summary>
    ''' Raised once per downloaded directory entry; the handler reports through the ByRef Success
    ''' flag, which alone decides whether create_nbst_innovaphone counts the entry as stored.
    ''' </summary>
    Public Event CheckExtension(ByVal Number As String, ByVal Name As String, ByVal STTORGID As Integer, ByVal CustomerID As Integer, ByRef Success As Boolean)
    ''' <summary>
    ''' Raised after each site in every pass, and once more when a hotel pass ends in an exception.
    ''' </summary>
    Public Event CheckCPNDSiteFinished()

    Public WriteOnly Property TerminateProgram() As Boolean
        Set(ByVal value As Boolean)
            m_terminate = value
        End Set
    End Property

    ''' <summary>
    ''' Runs setup in a fixed order: logging first so later steps can log, then the connection INIT
    ''' queries, then the database version INIT needs, and only then INIT. A failing Open is not
    ''' caught here, so construction throws.
    ''' </summary>
    Sub New(ByVal dbServerName As String, ByVal dbDatabaseName As String, ByVal SiteTableID As Integer, ByVal DebugLogging As Boolean, ByVal LogPath As String, ByVal SuppressNameChange As Boolean, ByVal HardWareIDField As String, ByVal MaxLogFileSize As Integer, ByVal MaxArchiveCount As Integer)

        gisDebug = DebugLogging
        m_suppressnamechange = SuppressNameChange
        ' Replace removes every "fld_", not only a leading one, e.g. "fld_serial" becomes
        ' "serial".
        m_hardwareidfeld = Replace(HardWareIDField, "fld_", "")
        ' Kept in the shared module value; the hotel passes build the site column name from it.
        mod_cpnd.SiteTableID = SiteTableID
        init_logging(LogPath, MaxLogFileSize, MaxArchiveCount)

        'ConnectionString SQL-Server
        Dim sqlConn As String = "Provider=SQLOLEDB.1;Persist Security Info=False;User ID=evtanex;Password='" & Password_Default & "';Initial Catalog=" & dbDatabaseName & ";Data Source=" & dbServerName
        'Connection zur SQL-Datenbank
        CDB = New ConnectionClass
        CDB.ConnectionString = sqlConn
        CDB.Open()

        ' Loads schedule and direction into CPNDCONF and clears the hourly and daily latches.
        Call get_configvalues()

        ' Must be read before INIT, which compares it as a string to choose where filter names
        ' come from.
        m_Dbversion = get_DBVersion()

        Log.LogMsg("Created new Instance of Innovaphone Class. Version:" & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductVersion & " isdebug:" & DebugLogging)

        'CPND Konfigurationsliste einlesen
        GetCPNDcfgList()

        'Initialisieren
        Call INIT()
    End Sub
    ''' <summary>
    ''' SiteTable arrives as a String but the main constructor takes an Integer, so Visual Basic
    ''' converts it and a non-numeric value throws InvalidCastException. Overloads without a
    ''' hardware ID field pass "" for it.
    ''' </summary>
    Sub New(ByVal dbServerName As String, ByVal dbDatabaseName As String, ByVal SiteTable As String, ByVal DebugLogging As Boolean, ByVal LogPath As String, ByVal SuppressNameChange As Boolean, ByVal MaxLogFileSize As Integer, ByVal MaxArchiveCount As Integer)
        Me.New(dbServerName, dbDatabaseName, SiteTable, DebugLogging, LogPath, SuppressNameChange, "", MaxLogFileSize, MaxArchiveCount)
    End Sub

    ''' <summary>
    ''' Defaults the archive count to 20.
    ''' </summary>
    Sub New(ByVal dbServerName As String, ByVal dbDatabaseName As String, ByVal SiteTable As String, ByVal DebugLogging As Boolean, ByVal LogPath As String, ByVal SuppressNameChange As Boolean, ByVal MaxLogFileSize As Integer)
        Me.New(dbServerName, dbDatabaseName, SiteTable, DebugLogging, LogPath, SuppressNameChange, "", MaxLogFileSize, 20)
    End Sub

    ''' <summary>
    ''' Defaults the log file size to 10 and the archive count to 20.
    ''' </summary>
    Sub New(ByVal dbServerName As String, ByVal dbDatabaseName As String, ByVal SiteTable As String, ByVal DebugLogging As Boolean, ByVal LogPath As String, ByVal SuppressNameChange As Boolean)
        Me.New(dbServerName, dbDatabaseName, SiteTable, DebugLogging, LogPath, SuppressNameChange, "", 10, 20)
    End Sub

    ''' <summary>
    ''' Defaults SuppressNameChange to False, then takes the defaults of the overload above.
    ''' </summary>
    Sub New(ByVal dbServerName As String, ByVal dbDatabaseName As String, ByVal SiteTable As String, ByVal DebugLogging As Boolean, ByVal LogPath As String)
        Me.New(dbServerName, dbDatabaseName, SiteTable, DebugLogging, LogPath, False)
    End Sub

    ''' <summary>
    ''' Rebuilds m_standort from STT rows whose rectel matches the LIKE pattern and whose
    ''' CPNDComTcpip flag is set.
    ''' </summary>
    Public Sub INIT()
        Dim RecStandorte As New Recordset
        Dim SQL As String
        Dim i As Integer = 0

        Try
            'Suchstring bilden
            SQL = "SELECT * FROM STT WHERE rectel like 'INNOVAPHONE%"
            ' isnull(...,0) treats a NULL flag as 0, so such sites are left out.
            SQL = SQL & "' And isnull(CPNDComTcpip,0) <> 0"

            'Recordset mit suchstring öffnen
            RecStandorte.Open(SQL, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

            ' With no rows, initdone keeps its previous value and the array is not touched.
            If RecStandorte.EOF = False Then
                If RecStandorte.RecordCount > 0 Then
                    'Relevante Informationen mit übergebenen Nummern aus Recordset holen
                    initdone = True
                    ' A keyset cursor gives a real RecordCount, which sizes the array, e.g. 3 rows
                    ' give indices 0 to 2, filled in cursor order.
                    ReDim m_standort(RecStandorte.RecordCount - 1)
                    While RecStandorte.EOF = False
                        With m_standort(i)
                            .ORGID = not_null(RecStandorte.Fields("orgID").Value, 0)
                            .STTID = not_null(RecStandorte.Fields("sttid").Value, 0)
                            .serveradr = not_null(RecStandorte.Fields("CPNDTcpipAdr").Value, "")
                            .user = not_null(RecStandorte.Fields("CPNDTcpipUsr").Value, "")
                            ' The stored password goes through MakeScrambleUnDo before it is
                            ' handed to the SOAP client.
                            .passwd = MakeScrambleUnDo(not_null(RecStandorte.Fields("CPNDTcpipPwd").Value, ""))
                            'Filter Namen für INOVAPHONE werden aktuell noch aus der INI geholt bis Feld in Stammdaten übersetzt wurde
                            If m_Dbversion <= "4.00.40" Then
                                ' Versions compare as strings, character by character. With
                                ' "4.00.39" the names come from the ini keys "Checkin"/"Checkout"
                                ' plus STTID, e.g. "Checkin7". A version such as "4.01" is
                                ' greater, so the names come from the fld_innocheck columns.
                                .CheckinFilter = GetIniWertDB("InnovaCPND", "Checkin" & .STTID, "")
                                .CheckOutFilter = GetIniWertDB("InnovaCPND", "Checkout" & .STTID, "")
                            Else
                                .CheckinFilter = not_null(RecStandorte.Fields("fld_innocheckin").Value, "")
                                .CheckOutFilter = not_null(RecStandorte.Fields("fld_innocheckout").Value, "")
                            End If
                            ' The code prefix always comes from the ini, key "Prefix" plus STTID,
                            ' and is empty when missing; it is put in front of the virtual number
                            ' on code check-in.
                            .CODE_Prefix = GetIniWertDB("InnovaCODE", "Prefix" & .STTID, "")
                            i = i + 1
                        End With
                        RecStandorte.MoveNext()
                    End While
                    ' One CustomTypes setting for all sites, read on each INIT.
                    CustomTypes = GetIniWertDB("InnovaCPND", "CustomTypes", "")
                    Log.LogMsg("Es wurden " & i & " Innovaphone-Standorte in der EVTANEX-Datenbank gefunden")
                Else
                    Log.LogMsg("Kein Innovaphone-Standort in der EVTANEX-Datenbank gefunden")
                End If
            End If
            RecStandorte.Close()

        Catch ex As Exception
            Log.LogError(ex, "ClsInnovaphone::INIT", True)
            ' Any failure leaves initdone False, so all workers stay idle until INIT succeeds
            ' again; the array may be partly filled.
            initdone = False
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Decides on each call whether to sync: a pending manual request wins, otherwise the interval
    ''' latches decide, so the method is meant to be called repeatedly and exits early when nothing
    ''' is due.
    ''' </summary>
    Public Sub makeCPND()
        Dim doit, ManualDo As Boolean
        Dim SITESOAP As clsInnovaphoneSoap
        Dim IPHONEORGLIST() As clsInnovaphoneSoap.INNO_NEBENSTELLE = Nothing

        If initdone = False Then Exit Sub

        'Prüfen, ob Manuelle Abgleiche angefordert wurden
        CPNDListMerker = GetCPNDcfgList()
        ' Len of a non-empty string is nonzero and counts as True; an empty list means no manual
        ' request. The list is also kept in CPNDListMerker.
        If Len(CPNDListMerker) Then
            Log.LogMsg("Starte händischen CPND Abgleich")
            ManualDo = True
            doit = True
        End If

        'Manueller Abgleich wurde nicht angefordert --> Konfiguration überprüfen
        If ManualDo = False Then
            Select Case CPNDCONF.Interval
                Case CPND_INTERVALL.STUNDEN
                    ' Hourly mode runs once in minute 0. Calls at 12:00:05 and 12:00:35 give one
                    ' run because HourlyDone latches, and the first call at 12:01 clears the latch
                    ' for 13:00. If no call falls in minute 0, that hour is skipped.
                    If Now.Minute = 0 Then
                        If CPNDCONF.HourlyDone = True Then
                            Exit Select
                        Else
                            Log.LogMsg("Starte stündlichen CPND Abgleich")
                            doit = True
                            CPNDCONF.HourlyDone = True
                        End If
                    Else
                        CPNDCONF.HourlyDone = False
                    End If
                Case CPND_INTERVALL.TAEGLICH
                    ' Daily mode compares the hour only. With CPNDZeit "02:30" the sync starts on
                    ' the first call between 02:00 and 02:59, DailyDone blocks more runs in that
                    ' hour, and a call in any other hour clears it.
                    If Now.Hour = CPNDCONF.TimeSTAMP.Hour Then
                        If CPNDCONF.DailyDone = True Then
                            'nix
                        Else
                            Log.LogMsg("Starte täglichen CPND Abgleich")
                            doit = True
                            CPNDCONF.DailyDone = True
                        End If
                    Else
                        CPNDCONF.DailyDone = False
                    End If
            End Select
        End If

        Try
            If doit = False Then Exit Sub

            For i = m_standort.GetLowerBound(0) To m_standort.GetUpperBound(0)
                Log.LogMsg("Starte CPND-Abgleich für Innovaphone-Standort " & m_standort(i).STTID)
                ' Each site gets a fresh SOAP client built from its own address, user and
                ' password.
                SITESOAP = New clsInnovaphoneSoap(m_standort(i).serveradr, m_standort(i).user, m_standort(i).passwd, gisDebug, m_suppressnamechange)
                If CPNDCONF.Direction = EnumCPNDDir.EnumdirUpload Then
                    Call Innovaphone_CPNDUpLoad(m_standort(i), SITESOAP, ManualDo)
                ElseIf CPNDCONF.Direction = EnumCPNDDir.EnumDirDownload Then
                    ' A failed download leaves the method at once, so later sites get no download
                    ' and no CheckCPNDSiteFinished in that run.
                    If SITESOAP.Innovaphone_CPNDDOWNLOAD(IPHONEORGLIST, m_standort(i).CODE_Prefix) = False Then Exit Sub
                    ' The download fills IPHONEORGLIST, which is passed on with the site's
                    ' organisation ID.
                    Call create_nbst_innovaphone(IPHONEORGLIST, m_standort(i).ORGID)
                End If
                Log.LogMsg("Beende CPND-Abgleich für Innovaphone-Standort " & m_standort(i).STTID)
                RaiseEvent CheckCPNDSiteFinished()
            Next
        Catch ex As Exception
            Log.LogError(ex, "clsInnovaPhone::makeCPND", True)
        End Try

    End Sub

    ''' <summary>
    ''' Uploads one directory entry with the name in both name fields. An exception is logged and
    ''' the function returns its default False, which the caller counts as a failure.
    ''' </summary>
    Private Function makeCPNDNebenstelle(ByVal number As String, ByVal name As String, ByRef Innova_soap As clsInnovaphoneSoap) As Boolean
        Try
            makeCPNDNebenstelle = Innova_soap.Innovaphone_CPNDUPLOAD(number, name, name)
        Catch ex As Exception
            Log.LogError(ex, "clsInnovaPhone::makeCPNDNebenstelle", True)
        End Try
    End Function


    ''' <summary>
    ''' Applies pending hotel requests for plain extensions (autcod = 0); a row is pending while
    ''' statakt differs from statreq. A nonzero statreq means check-in with the site's check-in
    ''' filter, and zero means check-out.
    ''' </summary>
    Public Sub makeHotCheckInOutExtension(ByVal isHotLiz As Boolean)
        Dim statFailure As Integer, statSuccess As Integer

        Dim INNOSOAP As clsInnovaphoneSoap
        Dim RS As New ADODB.Recordset
        Dim filter As String

        If initdone = False Then Exit Sub
        If isHotLiz = False Then Exit Sub

        ' SiteTableID 3 gives "ORG03"; a row belongs to a site when that column equals the site's
        ' ORGID.
        Dim siteColumn As String = "ORG" & SiteTableID.ToString("00")

        Dim SQL, UIState, BaseSQL As String
        Dim selFilter As Integer

        Try
            SQL = "SELECT * FROM org00 WHERE statakt <> statreq"
            BaseSQL = SQL

            For i = m_standort.GetLowerBound(0) To m_standort.GetUpperBound(0)
                SQL = BaseSQL & " AND autcod = 0 AND " & siteColumn & "=" & m_standort(i).ORGID

                ' As a string comparison, "4.01" itself is not greater than "4.01", so only later
                ' versions restrict rows to the default customer ID.
                If m_Dbversion > "4.01" Then
                    SQL = SQL & " AND fld_customerid=" & get_defaultMandantID()
                End If
                If gisDebug Then
                    Log.LogMsg("Innovaphone: Checkin/Checkout Hotel-Extensions - SQL:" & SQL)
                End If


                ' The same recordset object is opened and closed once per site.
                RS.Open(SQL, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

                If RS.EOF = False Then
                    If gisDebug Then Log.LogMsg("Innovaphone: Checkin/Checkout Hotel-Extensions - Listcount:" & RS.RecordCount & " Site-ID:" & m_standort(i).ORGID)
                    INNOSOAP = New clsInnovaphoneSoap(m_standort(i).serveradr, m_standort(i).user, m_standort(i).passwd, gisDebug, m_suppressnamechange)

                    While RS.EOF = False
                        If not_null(RS.Fields("statreq").Value, 0) <> 0 Then
                            filter = m_standort(i).CheckinFilter
                            UIState = "Freigegeben"
                            selFilter = 1
                        Else
                            UIState = "Gesperrt"
                            filter = m_standort(i).CheckOutFilter
                            selFilter = 0
                        End If

                        If makeHotelCheckinCheckoutNebenstelle(not_null(RS.Fields("orgnum").Value, ""), not_null(RS.Fields("orgnam").Value, ""), filter, INNOSOAP) Then
                            Log.LogMsg("Innovaphone Checkin/Checkout erfolgreich. Nebenstelle:" & RS.Fields("orgnum").Value & " Filter:" & filter)
                            ' Success copies the request into statakt, so the row no longer
                            ' matches statakt <> statreq and is not sent again.
                            RS.Fields("statakt").Value = selFilter
                            RS.Fields("statmsg").Value = UIState
                            RS.Update()
                            statSuccess = statSuccess + 1
                        Else
                            Log.LogMsg("Innovaphone Checkin/Checkout fehlgeschlagen. Nebenstelle:" & RS.Fields("orgnum").Value & " Filter:" & filter)
                            ' On failure the request is withdrawn by copying statakt back into
                            ' statreq, so the row is not retried; statmsg shows "Fehler".
                            RS.Fields("statmsg").Value = "Fehler"
                            'Anforderung zurücksetzen
                            RS.Fields("statreq").Value = RS.Fields("statakt").Value
                            RS.Update()
                            statFailure = statFailure + 1
                        End If

                        RS.MoveNext()
                    End While

                    ' The counters are not reset between sites, so each site's log line shows
                    ' totals since the method started.
                    Log.LogMsg("Innovaphone: Checkin/Checkout Extensions for Site with IP:" & m_standort(i).serveradr & " Success:" & statSuccess & " Failure:" & statFailure & " Total:" & statSuccess + statFailure)

                End If
                RS.Close()
                RaiseEvent CheckCPNDSiteFinished()
            Next
        Catch ex As Exception
            Log.LogError(ex, "clsInnovaphone::makeHotCheckInOut", True)
            ' An exception skips the remaining sites and raises the event once more.
            RaiseEvent CheckCPNDSiteFinished()
        End Try

    End Sub

    ''' <summary>
    ''' Checks out extensions that are released (statakt and statreq both 1) but that no tbl_org00
    ''' row links to through fld_autnst; each one gets the site's check-out filter.
    ''' </summary>
    Public Sub makeHotCheckInOutUnusedExt(ByVal isHotLiz As Boolean)
        Dim statFailure As Integer, statSuccess As Integer

        Dim INNOSOAP As clsInnovaphoneSoap
        Dim RS As New ADODB.Recordset
        Dim filter As String

        If initdone = False Then Exit Sub
        If isHotLiz = False Then Exit Sub

        Dim siteColumn As String = "ORG" & SiteTableID.ToString("00")

        Dim SQL, UIState, BaseSQL As String
        Dim selFilter As Integer

        Try
            SQL = "SELECT * FROM org00" & vbCrLf
            ' The left join plus "a.fld_orgnum is null" keeps only org00 rows that have no linked
            ' row.
            SQL = SQL & "left outer join tbl_org00 as a on org00.id = a.fld_autnst" & vbCrLf
            SQL = SQL & "WHERE statakt =1 and statreq = 1 and a.fld_orgnum is null"
            BaseSQL = SQL

            For i = m_standort.GetLowerBound(0) To m_standort.GetUpperBound(0)
                ' Columns carry the org00 prefix here because the joined table is part of the
                ' query.
                SQL = BaseSQL & " AND org00.autcod = 0 AND " & siteColumn & "=" & m_standort(i).ORGID

                If m_Dbversion > "4.01" Then
                    SQL = SQL & " AND org00.fld_customerid=" & get_defaultMandantID()
                End If
                If gisDebug Then
                    Log.LogMsg("Innovaphone: Checkin/Checkout Old Extensions - SQL:" & SQL)
                End If


                RS.Open(SQL, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

                If RS.EOF = False Then
                    If gisDebug Then Log.LogMsg("Innovaphone: Checkin/Checkout Old Extensions - Listcount:" & RS.RecordCount & " Site-ID:" & m_standort(i).ORGID)
                    INNOSOAP = New clsInnovaphoneSoap(m_standort(i).serveradr, m_standort(i).user, m_standort(i).passwd, gisDebug, m_suppressnamechange)

                    While RS.EOF = False
                        UIState = "Gesperrt"
                        filter = m_standort(i).CheckOutFilter
                        selFilter = 0

                        If makeHotelCheckinCheckoutNebenstelle(not_null(RS.Fields("orgnum").Value, ""), not_null(RS.Fields("orgnam").Value, ""), filter, INNOSOAP) Then
                            Log.LogMsg("Innovaphone Checkin/Checkout erfolgreich. Nebenstelle:" & RS.Fields("orgnum").Value & " Filter:" & filter)
                            RS.Fields("statakt").Value = selFilter
                            ' Success writes 0 to both statakt and statreq, so the row leaves the
                            ' released state and drops out of this query.
                            RS.Fields("statreq").Value = selFilter
                            RS.Fields("statmsg").Value = UIState
                            RS.Update()
                            statSuccess = statSuccess + 1
                        Else
                            Log.LogMsg("Innovaphone Checkin/Checkout fehlgeschlagen. Nebenstelle:" & RS.Fields("orgnum").Value & " Filter:" & filter)
                            ' On failure the state stays as it is, so the row matches again and is
                            ' retried on the next call.
                            RS.Fields("statmsg").Value = "Fehler"
                            RS.Update()
                            statFailure = statFailure + 1
                        End If

                        RS.MoveNext()
                    End While

                    Log.LogMsg("Innovaphone: Checkin/Checkout Unused Extensions for Site with IP:" & m_standort(i).serveradr & " Success:" & statSuccess & " Failure:" & statFailure & " Total:" & statSuccess + statFailure)

                End If
                RS.Close()
                RaiseEvent CheckCPNDSiteFinished()
            Next
        Catch ex As Exception
            Log.LogError(ex, "clsInnovaphone::makeHotCheckInOutUnusedExt", True)
            RaiseEvent CheckCPNDSiteFinished()
        End Try

    End Sub

    ''' <summary>
    ''' Handles code rows (autcod = 1) that have a pending request and link through autnst to an
    ''' extension row's ID. Check-in puts the check-in filter on the extension and uploads a
    ''' directory entry with the code's name and the prefixed virtual number. Check-out sets the
    ''' check-out filter and restores the extension's own name.
    ''' </summary>
    Public Sub makeHotCheckInOutCodes(ByVal isHotLiz As Boolean)
        Dim statFailure As Integer, statSuccess As Integer

        Dim INNOSOAP As clsInnovaphoneSoap
        Dim RS As New ADODB.Recordset
        Dim RSExtension As New ADODB.Recordset
        Dim filter, prefix, Extension, VirtualNum, Extensiontxt, VirtualNumTxt As String


        If initdone = False Then Exit Sub
        If isHotLiz = False Then Exit Sub

        Dim siteColumn As String = "ORG" & SiteTableID.ToString("00")

        Dim SQL, UIState, BaseSQL As String
        Dim selFilter As Integer

        Try
            'Für Beide Lesen
            SQL = "SELECT * FROM org00 WHERE statakt <> statreq"
            BaseSQL = SQL

            'Standortübergreifend durchlaufen
            For i = m_standort.GetLowerBound(0) To m_standort.GetUpperBound(0)
                SQL = BaseSQL & " AND autcod = 1 AND " & siteColumn & "=" & m_standort(i).ORGID
                If m_Dbversion > "4.01" Then
                    SQL = SQL & " AND fld_customerid=" & get_defaultMandantID()
                End If
                If gisDebug Then
                    Log.LogMsg("Innovaphone: Checkin/Checkout Hotel-CODE - SQL:" & SQL)
                End If

                RS.Open(SQL, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

                If RS.EOF = False Then
                    If gisDebug Then Log.LogMsg("Innovaphone: Checkin/Checkout Hotel-Codes - Listcount:" & RS.RecordCount & " Site-ID:" & m_standort(i).ORGID)
                    INNOSOAP = New clsInnovaphoneSoap(m_standort(i).serveradr, m_standort(i).user, m_standort(i).passwd, gisDebug, m_suppressnamechange)

                    While RS.EOF = False
                        'Lese erst CDBX Datensatz
                        SQL = "SELECT * FROM org00 WHERE statakt = statreq"
                        SQL = SQL & " AND autcod = 0 AND " & siteColumn & "=" & m_standort(i).ORGID
                        SQL = SQL & " AND ID = " & not_null(RS.Fields("autnst").Value, 0)
                        If m_Dbversion > "4.01" Then
                            SQL = SQL & " AND fld_customerid=" & get_defaultMandantID()
                        End If
                        If gisDebug Then
                            Log.LogMsg("SQL-String Extension:" & SQL)
                        End If

                        'Recordset öffnen
                        Try
                            ' Close throws when the recordset is not open, as on the first row or
                            ' after a row whose extension was found, so that error is ignored.
                            RSExtension.Close()
                        Catch ex As Exception
                        End Try

                        RSExtension.Open(SQL, CDB, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

                        ' When no extension matches, the code row is left untouched and is tried
                        ' again on the next call.
                        If RSExtension.EOF = True Then
                            Log.LogMsg(String.Format("Could not find Extension with ID {0} for Code {1}: SQL:" & SQL, RS.Fields("autnst").Value, RS.Fields("orgnum").Value))
                        Else
                            'If nicht gesperrt
                            If not_null(RS.Fields("statreq").Value, 0) <> 0 Then
                                'Code
                                Extension = not_null(RSExtension.Fields("orgnum").Value, "")
                                Extensiontxt = not_null(RSExtension.Fields("orgnam").Value, "")
                                VirtualNum = not_null(RS.Fields("orgnum").Value, "")
                                VirtualNumTxt = not_null(RS.Fields("orgnam").Value, "")
                                ' Both branches read the same numbers, names and prefix; only the
                                ' filter, the UI text and selFilter differ.
                                filter = m_standort(i).CheckinFilter
                                prefix = m_standort(i).CODE_Prefix
                                UIState = "Freigegeben"
                                selFilter = 1
                            Else
                                'Extension
                                UIState = "Gesperrt"
                                Extension = not_null(RSExtension.Fields("orgnum").Value, "")
                                Extensiontxt = not_null(RSExtension.Fields("orgnam").Value, "")
                                VirtualNum = not_null(RS.Fields("orgnum").Value, "")
                                VirtualNumTxt = not_null(RS.Fields("orgnam").Value, "")
                                filter = m_standort(i).CheckOutFilter
                                prefix = m_standort(i).CODE_Prefix
                                selFilter = 0
                            End If

                            ' selFilter = 1 is passed as the isCheckin flag.
                            If makeHotelCheckinCheckoutVirtualNumber(Extension, Extensiontxt, VirtualNum, VirtualNumTxt, prefix, filter, selFilter = 1, INNOSOAP) Then
                                Log.LogMsg("Innovaphone Checkin/Checkout erfolgreich. Virtuelle Nummer:" & VirtualNum & " Orginal Nummer:" & Extension)
                                RS.Fields("statakt").Value = selFilter
                                RS.Fields("statmsg").Value = UIState
                                ' A successful check-out clears the link to the extension.
                                If selFilter = 0 Then RS.Fields("autnst").Value = DBNull.Value
                                RS.Update()
                                statSuccess = statSuccess + 1
                            Else
                                Log.LogMsg("Innovaphone Checkin/Checkout fehlgeschlagen. Virtuelle Nummer:" & VirtualNum & " Orginale Nummer:" & Extension)
                                RS.Fields("statmsg").Value = "Fehler"
                                'Anforderung zurücksetzen
                                RS.Fields("statreq").Value = RS.Fields("statakt").Value
                                ' On failure the code request is withdrawn, and a failed check-in
                                ' also drops the link. The extension's statreq and statakt become
                                ' False after a failed check-in and True after a failed check-out,
                                ' so a failed check-out leaves the extension released.
                                If selFilter = 1 Then RS.Fields("autnst").Value = DBNull.Value
                                RSExtension.Fields("statreq").Value = IIf(selFilter = 1, False, True)
                                RSExtension.Fields("statakt").Value = IIf(selFilter = 1, False, True)
                                RS.Update()
                                RSExtension.Update()
                                statFailure = statFailure + 1
                            End If
                            ' Closed here only when an extension was found; otherwise the Try at
                            ' the top of the next row closes it.
                            RSExtension.Close()
                        End If
                        RS.MoveNext()
                    End While
                    Log.LogMsg("Innovaphone: Checkin/Checkout Codes for Site with IP:" & m_standort(i).serveradr & " Success:" & statSuccess & " Failure:" & statFailure & " Total:" & statSuccess + statFailure)
                End If
                RS.Close()
                RaiseEvent CheckCPNDSiteFinished()
            Next
        Catch ex As Exception
            Log.LogError(ex, "clsInnovaphone::makeHotCheckInOutCodes", True)
            RaiseEvent CheckCPNDSiteFinished()
        End Try

    End Sub


    ''' <summary>
    ''' Pushes every number from get_CPNDList for the site, passing the manual flag on, and counts
    ''' the results; 8 successes out of 10 rows are logged as "8/10". FormatNumber with no decimals
    ''' may add group separators to large counts.
    ''' </summary>
    Private Sub Innovaphone_CPNDUpLoad(ByVal site As standort_config, ByRef innova_soap As clsInnovaphoneSoap, ByVal IsManuellCPND As Boolean)
        Dim failure, success As Integer
        Dim nummer, nname As String
        Dim Nummern As New Recordset

        Try
            Nummern = get_CPNDList(site.STTID, IsManuellCPND)
            If Nummern.EOF = False Then
                If gisDebug Then Log.LogMsg("Innovaphone: CPND Upload Listcount: " & Nummern.RecordCount & " STTID:" & site.STTID)

                'Durch die upzudatenden Nummern durchlaufen
                While Nummern.EOF = False
                    nummer = Nummern.Fields("orgnum").Value
                    nname = not_null(Nummern.Fields("orgnam").Value, "")
                    'Nummern upzudaten
                    If makeCPNDNebenstelle(nummer, nname, innova_soap) Then
                        success = success + 1
                    Else
                        failure = failure + 1
                    End If
                    Nummern.MoveNext()
                End While
            End If

            ' Closed even when the list was empty.
            Nummern.Close()

            'Fehlermeldung und Ende
            Log.LogMsg("Innovaphone: CPND Abgleich abgeschlossen. Upload: " & FormatNumber(success, 0) & "/" & FormatNumber(failure + success, 0) & " STTID:" & site.STTID)
        Catch ex As Exception
            Log.LogError(ex, "Innovaphone_CPNDUpLoad", True)
        End Try

    End Sub

    ''' <summary>
    ''' Hands every downloaded entry to the CheckExtension handlers with the site's organisation ID
    ''' and the default customer ID, and counts stored and failed entries. m_terminate is checked
    ''' before each entry, and the summary is still logged after a stop.
    ''' </summary>
    Private Sub create_nbst_innovaphone(ByVal inno_nbst() As clsInnovaphoneSoap.INNO_NEBENSTELLE, ByVal sttORGID As Integer)
        Dim failure, success As Integer
        Dim actNebenstelle As clsInnovaphoneSoap.INNO_NEBENSTELLE
        Dim entryStored As Boolean
        Try
            ' A Nothing array makes GetLength throw; the Catch logs it and no event is raised.
            Log.LogMsg("Innovaphone: CPND Download Listcount: " & inno_nbst.GetLength(0) & " STTORGID:" & sttORGID)
            For Each actNebenstelle In inno_nbst
                If m_terminate = True Then Exit For
                ' Handlers must set Success for every extension, because entryStored is not reset
                ' between iterations. With no handler it stays False.
                RaiseEvent CheckExtension(actNebenstelle.Number, actNebenstelle.Name, sttORGID, get_defaultMandantID, entryStored)
                If entryStored = True Then
                    success = success + 1
                Else
                    failure = failure + 1
                End If
            Next
            'Fehlermeldung und Ende
            Log.LogMsg("Innovaphone: CPND Abgleich abgeschlossen. Download: " & FormatNumber(success, 0) & "/" & FormatNumber(failure + success, 0) & " STTORGID:" & sttORGID)
        Catch ex As Exception
            Log.LogError(ex, "create_nbst_innovaphone", True)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the SOAP filter result; an exception leaves status False.
    ''' </summary>
    Private Function makeHotelCheckinCheckoutNebenstelle(ByVal nebenstelle As String, ByVal Bezeichnung As String, ByVal filter As String, ByRef Innova_soap As clsInnovaphoneSoap) As Boolean
        Dim status As Boolean
        Try
            status = Innova_soap.Innovaphone_HotelFilter(nebenstelle, Bezeichnung, filter)
        Catch ex As Exception
            Log.LogError(ex, "clsInnovaPhone::makeHotelCheckinCheckoutNebenstelle", True)
        End Try
        makeHotelCheckinCheckoutNebenstelle = status
    End Function

    ''' <summary>
    ''' Only the directory upload decides the result, and the filter call's return value is ignored.
    ''' Check-in uploads the code description with prefix plus virtual number, e.g. prefix "9" and
    ''' number "101" give "9101". Check-out sends the extension description in both name fields.
    ''' </summary>
    Private Function makeHotelCheckinCheckoutVirtualNumber(ByVal ExtensionNumber As String, ByVal ExtensionDescription As String, ByVal VirtualNumber As String, ByVal CODEDescription As String, ByVal codePrefix As String, ByVal filter As String, ByVal isCheckin As Boolean, ByRef innova_soap As clsInnovaphoneSoap) As Boolean
        Dim status As Boolean
        Try
            If isCheckin = True Then
                innova_soap.Innovaphone_HotelFilter(ExtensionNumber, ExtensionDescription, filter, True)
                status = innova_soap.Innovaphone_CPNDUPLOAD(ExtensionNumber, CODEDescription, codePrefix & VirtualNumber)
            Else
                innova_soap.Innovaphone_HotelFilter(ExtensionNumber, ExtensionDescription, filter, True)
                status = innova_soap.Innovaphone_CPNDUPLOAD(ExtensionNumber, ExtensionDescription, ExtensionDescription)
            End If
        Catch ex As Exception
            Log.LogError(ex, "clsInnovaPhone::makeHotelCheckinCheckoutVirtualNumber", True)
        End Try
        makeHotelCheckinCheckoutVirtualNumber = status
    End Function

    Private Sub get_configvalues()

        ' Resets the whole structure first so no field from an earlier read survives.
        CPNDCONF = Nothing
        ' Val turns the setting into a number, 0 when it is missing or not numeric; makeCPND
        ' compares the result with the CPND_INTERVALL members.
        CPNDCONF.Interval = Val(readCFG("System", "CPNDIntervall", 0)) 'Inervall
        CPNDCONF.HourlyDone = False
        CPNDCONF.DailyDone = False
        CPNDCONF.LastUpdateTime = Nothing
        ' The "HH:MM" text is converted to a date, and makeCPND uses only its hour.
        CPNDCONF.TimeSTAMP = readCFG("System", "CPNDZeit", "00:00")
        ' Any nonzero value turns ChangedOnly on.
        CPNDCONF.ChangedOnly = IIf(Val(readCFG("System", "RecCPNDAenderung", 0)) = 0, False, True)

        ' Values other than those of EnumCPNDDir make makeCPND run neither branch.
        CPNDCONF.Direction = Val(readCFG("System", "CPNDUpdateRichtung", 0)) '0=Von TK; 1=Auf TK
    End Sub

End Class
