' Keeps the set of CPND timer groups stored as DataExchangeCPNDTimer rows in the cfg table and
' builds the recordset of org00 entries to send for a site. GetCPNDcfgList first calls
' ResetCPNDcfgList to purge timer and cpnd rows older than six hours, then returns the next group
' not yet listed in the shared CPNDcfgList. get_CPNDList reads CPNDListMerker and SiteTableID and
' calls GetCPNDGroupState to choose between the plain query and the group query. The module fields
' and CPNDCONF must be set before these calls.
Option Strict Off
Option Explicit On
Imports ADODB

Module mod_cpnd
    ''' <summary>
    ''' Formatted as two digits to pick the org00 column that stt.orgid is joined on, so 3 selects
    ''' ORG03.
    ''' </summary>
    Public SiteTableID As Integer

    ''' <summary>
    ''' Of these fields only ChangedOnly is read in this module.
    ''' </summary>
    Structure CPND_CONFIG
        Dim Interval As Integer
        Dim Direction As Integer
        Dim LastUpdateTime As Date
        Dim HourlyDone As Boolean
        Dim DailyDone As Boolean
        Dim TimeSTAMP As Date
        Dim ChangedOnly As Boolean
    End Structure

    Public CPNDCONF As CPND_CONFIG

    ' Values of the CPNDIntervall setting; 0 is off.
    Enum CPND_INTERVALL
        STUNDEN = 1
        TAEGLICH = 2
    End Enum

    ''' <summary>
    ''' Returns the first group, in cfgvalue order, whose name is not in CPNDcfgList, and rewrites
    ''' CPNDcfgList to all groups up to it; with CPNDcfgList "A" and rows A, B it returns "B" and
    ''' leaves "A|B". If every group is listed, or the list is "1", it returns empty and the list
    ''' becomes every group.
    ''' </summary>
    Function GetCPNDcfgList() As String
        Dim tmpisActiv As String
        Dim tmpTimerGroup As String
        Dim isTreffer As Boolean
        Dim rs As New Recordset
        Dim sTimerList As String

        tmpTimerGroup = String.Empty
        sTimerList = String.Empty
        Try
            ' The purge runs first so that groups whose timers expired are neither returned nor
            ' kept in the list.
            ResetCPNDcfgList()
            isTreffer = False
            If Left(CPNDcfgList, 1) = "-" Then CPNDcfgList = Mid(CPNDcfgList, 2)
            rs.Open("Select * from cfg where keyword like 'DataExchangeCPNDTimer%' order by cfgvalue", CDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            Do While Not rs.EOF
                ' The group name is whatever follows the keyword prefix.
                tmpTimerGroup = Mid(rs.Fields("KeyWord").Value, Len("DataExchangeCPNDTimer") + 1)
                tmpisActiv = rs.Fields("CFGValue").Value
                sTimerList = sTimerList & tmpTimerGroup & "|"
                ' Whole names between "|" are matched, so a group whose name sits inside a longer
                ' listed name is not taken as seen.
                If CPNDcfgList = "1" Or InStr("|" & CPNDcfgList & "|", "|" & tmpTimerGroup & "|") > 0 Then
                Else
                    isTreffer = True
                    ' sTimerList already holds this new group with a trailing "|", which the code
                    ' after the loop trims.
                    CPNDcfgList = sTimerList
                    Exit Do
                End If
                rs.MoveNext()
            Loop
            rs.Close()
            If Right(sTimerList, 1) = "|" Then sTimerList = Left(sTimerList, Len(sTimerList) - 1)
            CPNDcfgList = sTimerList
        Catch e As Exception
            Log.LogError(e, "GetCPNDcfgList", True)
        End Try

        If gisDebug Then Log.LogMsg("GetCPNDcfg isTreffer:" & isTreffer)
        ' tmpTimerGroup still holds the unseen group because the loop exited on it.
        If isTreffer = True Then Return tmpTimerGroup
        Return String.Empty
    End Function

    ''' <summary>
    ''' Each cfgvalue must start with 14 digits in year, month, day, hour, minute, second order
    ''' followed by exactly two more characters, which are cut off before parsing; a shorter or
    ''' non-numeric value throws, and the error is only logged.
    ''' </summary>
    Private Function ResetCPNDcfgList() As Boolean
        Dim tmpTimerStamp As Date
        Dim ciTimer, FullTimer As String
        Dim rs As New Recordset
        Dim inzahl As String
        Try
            inzahl = ""
            rs.Open("Select * from cfg where keyword like 'DataExchangeCPNDTimer%' order by cfgvalue", CDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            Do While Not rs.EOF
                FullTimer = rs.Fields("CFGValue").Value
                ciTimer = Left(FullTimer, Len(FullTimer) - 2)
                tmpTimerStamp = DateSerial(Mid(ciTimer, 1, 4), Mid(ciTimer, 5, 2), Mid(ciTimer, 7, 2))
                ' Rows whose timestamp is more than six hour boundaries old are collected as
                ' cfgvalue equality tests joined by " or ", with quotes doubled.
                tmpTimerStamp = CDate(tmpTimerStamp & " " & TimeSerial(Mid(ciTimer, 9, 2), Mid(ciTimer, 11, 2), Mid(ciTimer, 13, 2)))

                'Timer = 7 Stunden alt -> alt in "inzahl"
                If DateDiff("h", tmpTimerStamp, Now) > 6 Then inzahl = inzahl & "cfgvalue='" & Replace(rs.Fields("CFGValue").Value, "'", "''") & "'" & " " & "or" & " "
                rs.MoveNext()
            Loop
            rs.Close()
            ' The trailing " or " is cut so the WHERE clause is complete; when nothing expired no
            ' delete is run.
            If Right(inzahl, Len(" or ")) = " or " Then inzahl = Left(inzahl, Len(inzahl) - Len(" or "))
            If inzahl <> "" Then
                CDB.Execute("delete from cfg where " & inzahl)
            End If
            ' cpnd rows expire on the same six-hour rule, using the server clock rather than Now.
            CDB.Execute("delete from cpnd where datediff(hour,cpndtimestamp,getdate())>6")
        Catch e As Exception
            Log.LogError(e, "ResetCPNDcfgList", True)
        End Try
    End Function

    ''' <summary>
    ''' Returns whether the timer value for Group ends in "1"; if several rows match, the last one
    ''' read decides, and with no match the result is False. Database errors are not caught here.
    ''' </summary>
    Public Function GetCPNDGroupState(ByVal Group As String) As Boolean
        Dim tmpisActiv As String
        Dim tmpTimerGroup As String
        Dim tmpBoolAktiv As Boolean
        Dim rs As New Recordset

        rs.Open("Select * from cfg where keyword like 'DataExchangeCPNDTimer%' order by cfgvalue", CDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
        Do While Not rs.EOF
            tmpTimerGroup = Mid(rs.Fields("KeyWord").Value, Len("DataExchangeCPNDTimer") + 1)
            If Group = tmpTimerGroup Then
                tmpisActiv = rs.Fields("CFGValue").Value
                tmpBoolAktiv = IIf(Right(tmpisActiv, 1) = "1", True, False)
            End If
            rs.MoveNext()
        Loop
        rs.Close()

        Return tmpBoolAktiv
    End Function

    ''' <summary>
    ''' Returns an open keyset recordset the caller must close, or Nothing after logging on error.
    ''' Without manual mode every matching org00 row of the site is taken; in manual mode with an
    ''' active group only rows linked through cpnd to CPNDListMerker are taken.
    ''' </summary>
    Function get_CPNDList(ByVal STTID As Integer, ByVal isManuellCPND As Boolean) As Recordset
        Dim rs As New Recordset
        Dim isAutoCPND As Boolean
        Dim FeldOrgNam As String
        Dim bquery As String
        Try
            ' Outside manual mode isAutoCPND stays False, so the group query is never used.
            If isManuellCPND = True Then isAutoCPND = GetCPNDGroupState(CPNDListMerker)
            FeldOrgNam = "ORG" & SiteTableID.ToString("00")
            If isAutoCPND = False Then
                bquery = "select org00.id,org00.orgnum,org00.orgnam, org00.cpndupdate,org00.cpndname from org00" & vbCrLf
                bquery = bquery & "inner join stt on stt.orgid=org00." & FeldOrgNam & vbCrLf
                bquery = bquery & "where stt.rectel like 'INNOVAPHONE%' and autcod<>1 and isnull(cpndnup,0)=0 and STT.STTID =" & STTID & vbCrLf
            Else
                bquery = "select org00.id,org00.orgnum,org00.orgnam,org00.cpndupdate,org00.cpndname from cpnd left join org00 on cpndorgid=org00.id" & vbCrLf
                bquery = bquery & "inner join stt on stt.orgid=org00." & FeldOrgNam & vbCrLf
                bquery = bquery & "where stt.rectel like 'INNOVAPHONE%' and autcod<>1 and isnull(cpndnup,0)=0 and STT.STTID =" & STTID & vbCrLf
                bquery = bquery & "AND cpndgroup='" & Replace(CPNDListMerker, "'", "''") & "'" & vbCrLf
            End If
            ' A row is skipped when its cpndupdate already equals orgnam, a "|" and cpndname, with
            ' nulls as empty; orgnam "X" and no cpndname compares against "X|".
            If CPNDCONF.ChangedOnly Then bquery = bquery & " and (cpndupdate is null or cpndupdate <> isnull(orgnam,'') + '|' + isnull(cpndname,''))" & vbCrLf
            If gisDebug Then Log.LogMsg("get_CPNDList SQL:" & bquery)
            rs.Open(bquery, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

            Return rs
        Catch ex As Exception
            Log.LogError(ex, "cls_main::get_CPNDList", False)
            Return Nothing
        End Try
    End Function

End Module
