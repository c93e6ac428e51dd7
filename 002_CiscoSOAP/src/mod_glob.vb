' Shares one ADODB connection, CDB, and builds helpers on it: key/value settings in the CFG table,
' logging setup, a cached lowest customer id, a character unscrambler, and handling of the CPND
' timer groups. Every query runs on CDB. writeCFG, GetCPNDcfgList and ResetCPNDcfgList call
' reconnect when they fail. reconnect rebuilds CDB from CDB_Connstring at most once in any 300
' seconds. Several routines write to Log, so init_logging has to run before them. GetCPNDcfgList
' first purges stale timer rows through ResetCPNDcfgList, then walks the remaining groups, using
' the module-level CPNDcfgList text to remember which groups it has already handed out.
Option Explicit On 
Imports System
Imports ADODB

Module mod_glob

    ''' <summary>
    ''' Every query here uses this connection, and reconnect replaces it with a new Connection
    ''' object, so callers should read CDB each time instead of keeping their own reference.
    ''' </summary>
    Public CDB As Connection       'allgemeine DB-Verbindung
    ''' <summary>
    ''' Holds the groups already handed out by GetCPNDcfgList, joined by "|". It keeps its value
    ''' between calls, and each call overwrites it.
    ''' </summary>
    Public CPNDcfgList As String
    Public CPNDListMerker As String
    Public Log As cls_logging
    ''' <summary>
    ''' When True, GetCPNDcfgList logs whether it found an unhandled group.
    ''' </summary>
    Public gisDebug As Boolean

#Region "Struktur Updates"
    Public Structure DeviceUpdate
        Public MACAdresse As String
        Public CSS As String
        Public HasChanged As Boolean
        ''' <summary>
        ''' Stays Nothing until an array is assigned.
        ''' </summary>
        Public Lines() As LineUpdate
    End Structure

    Public Structure LineUpdate
        Public index As String
        Public hasLabel As Boolean
        Public Label As String
        Public Display As String
        Public Alerting As String
        Public DirNumber As String
        Public ringSetting As String
        Public ConSecRingSetting As String
        Public E164Mask As String
        Public DialPlan As String
        Public MWLPolicy As String
    End Structure
#End Region

    ''' <summary>
    ''' Returns cfgvalue for the section and keyword. It returns objDefault when no row exists, when
    ''' the value is DBNull or when the query fails. Errors are swallowed here without logging or
    ''' reconnect.
    ''' </summary>
    Public Function readCFG(ByVal strSection As String, ByVal strKeyword As String, _
                            ByVal objDefault As Object) As Object

        readCFG = Nothing
        Dim objRS As New Recordset
        Dim strSQL As String

        ' The default is assigned first inside the Try, so an exception in the query still leaves
        ' objDefault as the result.
        Try
            'Lesen
            ' 25.02.2015
            readCFG = objDefault

            ' Single quotes are doubled so that names containing an apostrophe still form valid
            ' SQL and match.
            strSQL = "select cfgvalue from CFG where [section] = '" & Replace(strSection, "'", "''") & "'" + _
                     " and keyword = '" & Replace(strKeyword, "'", "''") & "'"
            objRS.Open(strSQL, CDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            ' When several rows match, only the first row read is used.
            If Not objRS.EOF() Then readCFG = not_null(objRS.Fields.Item("cfgvalue").Value, objDefault)

            objRS.Close()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' An empty keyword deletes the whole section, an empty value deletes one entry, and anything
    ''' else updates or inserts. The result is True on success. On any exception the result is False
    ''' and reconnect is called, which does nothing if a reconnect was already tried within the last
    ''' 300 seconds.
    ''' </summary>
    Public Function writeCFG(ByVal strSection As String, ByVal strKeyword As String, ByVal strValue As String) As Boolean
        Dim objRS As New Recordset
        Dim strSQL As String
        Dim blnIsNewKey As Boolean

        Try
            'Schreiben
            If strKeyword = "" Then
                'Löschen der gesamten Sektion
                CDB.Execute("delete from CFG where [section] = '" & Replace(strSection, "'", "''") & "'")
            Else
                If strValue = "" Then
                    'Löschen eines einzelnen Eintrages
                    CDB.Execute("delete from CFG where [section] = '" & Replace(strSection, "'", "''") & "'" + _
                                " and keyword = '" & Replace(strKeyword, "'", "''") & "'")
                Else
                    strSQL = "select cfgvalue from CFG where [section] = '" & Replace(strSection, "'", "''") & "'" + _
                             " and keyword = '" & Replace(strKeyword, "'", "''") & "'"
                    ' A keyset cursor is used because a forward-only ADO cursor reports
                    ' RecordCount as -1, which would match none of the branches below.
                    objRS.Open(strSQL, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                    ' A count of 1 updates in place and 0 inserts. More than 1 deletes all
                    ' duplicates through a recursive call with an empty value and then inserts one
                    ' fresh row, so two rows for one keyword end as a single row holding strValue.
                    If objRS.RecordCount() = 1 Then
                        'Ergebniss vorhanden - > Update
                        objRS.Fields.Item("cfgvalue").Value = strValue
                        objRS.Update()
                    ElseIf objRS.RecordCount() = 0 Then
                        'kein Ergebniss -> Insert
                        blnIsNewKey = True
                    ElseIf objRS.RecordCount() > 1 Then
                        'mehrere Ergebnisse -> erstmal löschen -> Kaputt!
                        writeCFG(strSection, strKeyword, "")
                        blnIsNewKey = True
                    End If
                    objRS.Close()

                    If blnIsNewKey Then
                        CDB.Execute("insert into CFG (section,keyword,cfgvalue) values ('" & Replace(strSection, "'", "''") & "','" & _
                                 Replace(strKeyword, "'", "''") & "','" & Replace(strValue, "'", "''") & "')")
                    End If
                End If
            End If
            writeCFG = True
        Catch ex As Exception
            writeCFG = False
            Call reconnect()
        End Try
    End Function

   ''' <summary>
   ''' Only DBNull is replaced by the default; Nothing and every other value are returned unchanged.
   ''' </summary>
   Public Function not_null(ByVal value As Object, ByVal [default] As Object) As Object
      '------------------------------------------------------------------
      '   ZWECK: Prüft auf Nullwert und liefert bei Bedarf Defaultwert
      '  INPUT: [value] = Eingabewert
      '         [default] = Defaultwert
      ' RETURN: Eingabewert oder Defaultwert
      '------------------------------------------------------------------
      If value IsNot DBNull.Value Then Return value
      Return [default]
   End Function

   ''' <summary>
   ''' Creates Log, writing to CCM_SOAP.log in LogPath. LogSize and the fixed 20 are passed to
   ''' cls_logging unchanged.
   ''' </summary>
   Public Sub init_logging(ByVal LogPath As String, ByVal LogSize As Integer)

      If LogPath.Length = 0 Then
         LogPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
         ' This assignment overrides the one above, so an empty path ends up as the application
         ' domain's base directory.
         LogPath = System.AppDomain.CurrentDomain.BaseDirectory

      End If

         ' Logging
      Log = New cls_logging(LogPath & "\CCM_SOAP.log", LogSize, 20)

   End Sub

   ''' <summary>
   ''' Overload that uses a LogSize of 10.
   ''' </summary>
   Public Sub init_logging(ByVal LogPath As String)
      init_logging(LogPath, 10)

   End Sub

   ''' <summary>
   ''' Cache for get_defaultMandantID; 0 means it has not been loaded yet.
   ''' </summary>
   Private G_DefaultMandantID As Integer
#Disable Warning BC42010 ' Die Funktion "get_defaultMandantID" weist nicht alle Codepfade einen Wert zu. Ist das beabsichtigt?
#Disable Warning BC42105 ' Funktion weist nicht alle Codepfade einen Wert zu.
   Public Function get_defaultMandantID() As Integer
      Try

         ' Comparing an Integer with Nothing compares it with 0, so a lowest id of 0 is queried
         ' again on every call.
         If G_DefaultMandantID = Nothing Then

            Dim sqlStr As String
            Dim rs_mandant As Recordset

            sqlStr = "SELECT min(id) as MinID FROM tbl_customer"

            rs_mandant = New Recordset
            rs_mandant.Open(sqlStr, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockReadOnly)

            ' If tbl_customer is empty, MIN returns DBNull. Converting that to Integer throws, and
            ' the function returns -1.
            G_DefaultMandantID = rs_mandant.Fields("MinID").Value()

            rs_mandant.Close()

         End If

         Return G_DefaultMandantID

      Catch ex As Exception
         ' If the failure happens before the assignment above, the cache stays 0 and the next call
         ' queries again.
         Return -1
      End Try

   End Function
#Enable Warning BC42105 ' Funktion weist nicht alle Codepfade einen Wert zu.
#Enable Warning BC42010 ' Die Funktion "get_defaultMandantID" weist nicht alle Codepfade einen Wert zu. Ist das beabsichtigt?

    ''' <summary>
    ''' Each character code is XORed with a key derived from its 1-based position and the key 100.
    ''' The key 100 is then subtracted and the result is wrapped into 1 to 256. Input longer than
    ''' 255 characters is cut off first.
    ''' </summary>
    Public Function MakeScrambleUnDo(ByVal Scramble As String) As String
        Dim iScrambleKey As Integer = 100 'Standardkey
        Dim i As Integer
        Dim iPos As Integer
        Dim strScramble As String
        Dim strRet = ""

        'Scramblefeld max 255 Zeichen
        If Len(Scramble) > 255 Then
            Scramble = Left(Scramble, 255)
        End If
        'verschlüsselung
        For iPos = 1 To Len(Scramble)

            'calcnewkeypart
            i = iPos + iScrambleKey
            ' The key part repeats every 32 positions and lies between 224 and 255. Example:
            ' position 1 gives (1+100) Mod 32 = 5, and 5 + 224 = 229.
            i = i Mod 32
            i = i + 256 - 32

            'calcnewdoScramblepart
            'nächsten Buchstabe von s ermitteln
            strScramble = Asc(Mid(Scramble, iPos, 1))
            ' Worked example: code 229 at position 1 gives 229 Xor 229 = 0, minus 100 = -100. Mod
            ' 256 leaves -100, and the loop below adds 256 to give 156.
            strScramble = (strScramble Xor i) - iScrambleKey
            strScramble = strScramble Mod 256
            ' VB Mod keeps the sign of the dividend, so zero and negative results are lifted by
            ' 256. The result therefore lies in 1 to 256, with 0 becoming 256.
            Do While strScramble <= 0
                strScramble = strScramble + 256
            Loop
            strRet = strRet & (Chr(strScramble))
        Next iPos
        'rückgabe
        MakeScrambleUnDo = strRet

    End Function

#Region "vierstellige Ziffer"
#Disable Warning BC42105 ' Funktion weist nicht alle Codepfade einen Wert zu.
#Disable Warning BC42010 ' Die Funktion weist nicht alle Codepfade einen Wert zu. Ist das beabsichtigt?
   'Liest die CPND-Konfiguration aus der Config-Tabelle
   'und liefert die nächste noch nicht verarbeitete Gruppe zurück
   Public Function GetCPNDcfgList() As String
      ' Returns the next timer group not yet listed in CPNDcfgList. It returns an empty string
      ' when every group is listed, when the list is "1" or when an error occurs.
      Dim isTreffer As Boolean
      Dim cfgValue As String, Group As String, CPNDcfgListFound As String
      Dim rsCFG As New Recordset
      Group = String.Empty
      CPNDcfgListFound = String.Empty

      Try
         isTreffer = False
         ' Stale timer rows are purged first so that expired groups are not handed out.
         ResetCPNDcfgList()
         If Left(CPNDcfgList, 1) = "-" Then
            CPNDcfgList = Mid(CPNDcfgList, 2)

         End If

         rsCFG.Open("Select * from cfg where keyword like 'DataExchangeCPNDTimer%' order by cfgvalue", _
             CDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
         While Not rsCFG.EOF()
            ' The group is the keyword text after the 21-character prefix "DataExchangeCPNDTimer".
            Group = Mid(rsCFG.Fields.Item("KeyWord").Value, Len("DataExchangeCPNDTimer") + 1)
            cfgValue = rsCFG.Fields.Item("CFGValue").Value
            ' Collects every group read so far, in cfgvalue order, each followed by "|".
            CPNDcfgListFound = CPNDcfgListFound & Group & "|"
            ' CPNDcfgList holds the groups already handled, joined by "|". The value "1" counts
            ' every group as handled. A group counts as handled when its whole name stands
            ' between "|" in the list text.
            If Not (CPNDcfgList = "1" Or InStr("|" & CPNDcfgList & "|", "|" & Group & "|") > 0) Then
               'ok gefunden eine Cfg Nummer die noch nicht drin war
               isTreffer = True
               ' The end of the function overwrites this value with the same collected text minus
               ' its trailing "|".
               CPNDcfgList = CPNDcfgListFound
               Exit While
            End If
            rsCFG.MoveNext()
         End While
         rsCFG.Close()

         'remove last |
         If Right(CPNDcfgListFound, 1) = "|" Then
            CPNDcfgListFound = Left(CPNDcfgListFound, Len(CPNDcfgListFound) - 1)

         End If

         ' Worked example: with list "A|B" and rows A, B, C, group C is new, so the list becomes
         ' "A|B|C" and "C" is returned. On the next call all three are listed, the list stays
         ' "A|B|C" and an empty string is returned. A list of "1" is likewise replaced by all
         ' groups.
         CPNDcfgList = CPNDcfgListFound

      Catch ex As Exception
         Log.LogError(ex, "GetCPNDcfgList", True)
         Call reconnect()
      End Try

      If gisDebug Then Log.LogMsg("GetCPNDcfg isTreffer:" & isTreffer)
      If isTreffer Then Return Group
      Return String.Empty
   End Function

    'Löscht nicht mehr verfügbare Konfigurationen aus der Config-DB
   Private Function ResetCPNDcfgList() As Boolean
      Dim TS As Date
      Dim rs As New Recordset
      Dim strVal As String
      Dim stampText As String

      Dim strKeywords As String

      Try

         strKeywords = ""
         rs.Open("Select * from cfg where keyword like 'DataExchangeCPNDTimer%' order by cfgvalue", CDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
         While Not rs.EOF()

            strVal = rs.Fields.Item("CFGValue").Value
            ' The value's last two characters are dropped. The rest is read as year (4), month
            ' (2), day (2), hour (2), minute (2) and second (2). A value not in this form throws,
            ' which aborts the whole purge.
            stampText = Left(strVal, Len(strVal) - 2)
            TS = DateSerial(Mid(stampText, 1, 4), Mid(stampText, 5, 2), Mid(stampText, 7, 2))
            TS = CDate(TS & " " & TimeSerial(Mid(stampText, 9, 2), Mid(stampText, 11, 2), Mid(stampText, 13, 2)))

            ' DateDiff with "h" counts hour boundaries crossed, so a row goes only once at least 7
            ' boundaries lie between its stamp and now.
            If DateDiff("h", TS, Now()) > 6 Then
               ' Rows are matched for deletion by cfgvalue, so any cfg row with the same value is
               ' removed too, whatever its keyword.
               strKeywords = strKeywords & "cfgvalue='" & Replace(CStr(rs.Fields.Item("CFGValue").Value), "'", "''") & "'" & " " & "or" & " "
            End If
            rs.MoveNext()

         End While
         rs.Close()

         ' Strips the trailing " or " so the WHERE clause is valid; with no stale rows, nothing is
         ' deleted from cfg.
         If Right(strKeywords, Len(" or ")) = " or " Then strKeywords = Left(strKeywords, Len(strKeywords) - Len(" or "))

         If strKeywords <> "" Then CDB.Execute("delete from cfg where " & strKeywords)

         'Überflüssiges aus CPND löschen
         CDB.Execute("delete from cpnd where datediff(hour,cpndtimestamp,getdate())>6")

      Catch ex As Exception
         Log.LogError(ex, "ResetCPNDcfgList", True)
         Call reconnect()
      End Try
      Return False
   End Function

   ' Ermittelt ob die gesuchte Nummer Konfiguriert ist
   Public Function GetCPNDGroupState(ByVal Group As String) As Boolean
      ' Returns True when the group's cfgvalue ends in "1". If several rows match, the last one in
      ' cfgvalue order wins, and an unknown group gives False. Errors are not caught here and
      ' reach the caller.
      Dim strState As String
      Dim rsCFG As New Recordset
      Dim strGroup As String
      Dim blnState As Boolean

      rsCFG.Open("Select * from cfg where keyword like 'DataExchangeCPNDTimer%' order by cfgvalue", CDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
      While Not rsCFG.EOF()

         strGroup = Mid(rsCFG.Fields.Item("KeyWord").Value, Len("DataExchangeCPNDTimer") + 1)
         If Group = strGroup Then
            strState = rsCFG.Fields.Item("CFGValue").Value
            blnState = IIf(Right(strState, 1) = "1", True, False)
         End If
         rsCFG.MoveNext()

      End While

      rsCFG.Close()
      Return blnState

   End Function
#Enable Warning BC42010 ' Die Funktion weist nicht alle Codepfade einen Wert zu. Ist das beabsichtigt?
#Enable Warning BC42105 ' Funktion weist nicht alle Codepfade einen Wert zu.
#End Region

   'Wiederaufbau der DB-Verbindung
   Public Function reconnect() As Boolean
      ' LastTryTime starts at the minimum Date, so the first call always tries to reconnect. Later
      ' tries happen only after more than 300 seconds; otherwise False is returned without
      ' touching CDB.
      Static LastTryTime As Date
      Try
         If Math.Round(Math.Abs(DateDiff("s", Now(), LastTryTime)), 0) > 300 Then

            Log.LogMsg("Trying to Reconnect to the Database")
            ' The time is stamped before the attempt, so a failed open also blocks retries for 300
            ' seconds.
            LastTryTime = Now
            'Alle anderen mit "close" auf die DB verarbeitet. Reconnect wird nicht darüber verarbeitet
            Try
               ' Close errors are ignored so that a broken connection can still be replaced.
               If CDB.State <> 0 Then CDB.Close()
            Catch ex As Exception

            End Try

            CDB = New ADODB.Connection
            CDB.ConnectionString = CDB_Connstring
            CDB.Open()
            Log.LogMsg("Reconnect: Verbindung zum Server erfolgreich aufgebaut")

            reconnect = True
         Else
            reconnect = False
         End If
      Catch ex As Exception
         Log.LogError(ex, "cls_main::reconnect", True)
         reconnect = False
      End Try

   End Function

   ''' <summary>
   ''' Closes the recordset if its State is 1 (open) and clears the caller's variable through ByRef.
   ''' Returns True on success and False on error. It also returns False when passed Nothing,
   ''' because that path ends with the function's default value.
   ''' </summary>
   Public Function DbCloseRecordset(ByRef objRS As Recordset) As Boolean

      Try
         If Not objRS Is Nothing Then

            If objRS.State = 1 Then objRS.Close()
            objRS = Nothing
            Return True
         End If
      Catch ex As Exception
         Log.LogError(ex, "DbCloseRecordset", True)
         objRS = Nothing
         Return False
      End Try


   End Function

#Region "Public Deklaration"
    ' Connectionstring
   Public CDB_Connstring As String

#End Region

End Module
