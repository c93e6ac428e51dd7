' Holds the state shared across the program (log, ADODB connection, CPND list fields, debug flag)
' and helpers that read cfg, VER and tbl_customer through that connection. Each helper needs CDB
' to be open, and the error paths that log need init_logging to have run. readCFG and GetIniWertDB
' both turn missing or null values into the caller's default.
Option Strict Off
Option Explicit On
Imports ADODB

Module mod_glob
    Public Log As cls_logging
    Public CDB As Connection
    ''' <summary>
    ''' Written by GetCPNDcfgList as group names joined by "|"; the value "1" makes every group
    ''' count as listed.
    ''' </summary>
    Public CPNDcfgList As String
    ''' <summary>
    ''' Names the group that get_CPNDList filters on and checks with GetCPNDGroupState.
    ''' </summary>
    Public CPNDListMerker As String
    Public gisDebug As Boolean
    Public CustomTypes As String

    ''' <summary>
    ''' An empty LogPath puts INNO_SOAP.log in the application base directory; a Nothing path throws
    ''' on the Length check.
    ''' </summary>
    Public Sub init_logging(ByVal LogPath As String, ByVal MaxSizeMB As Integer, ByVal MaxArchive As Integer)
        Dim logDir As String
        If LogPath.Length = 0 Then
            logDir = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            logDir = System.AppDomain.CurrentDomain.BaseDirectory
        Else
            logDir = LogPath
        End If
        Log = New cls_logging(logDir & "\INNO_SOAP.log", MaxSizeMB, MaxArchive)
    End Sub

    ''' <summary>
    ''' Only DBNull.Value is swapped for the default; Nothing and other values pass through
    ''' unchanged.
    ''' </summary>
    Public Function not_null(ByVal value As Object, ByVal [default] As Object) As Object
        If (value IsNot DBNull.Value) Then
            Return (value)
        Else
            Return ([default])
        End If
    End Function

    ''' <summary>
    ''' Zero marks the cache as not yet loaded, so the query runs until a nonzero id is stored.
    ''' </summary>
    Private defaultMandantID As Integer
    Public Function get_defaultMandantID() As Integer
        Dim rs As New Recordset
        Try
            ' A null MinID from an empty table fails the integer assignment, giving -1 and leaving
            ' the cache unset so a later call tries again.
            If defaultMandantID = 0 Then
                Dim sql As String = "SELECT min(id) as MinID FROM tbl_customer"
                rs.Open(sql, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockReadOnly)
                defaultMandantID = rs.Fields("MinID").Value
                rs.Close()
            End If
            Return defaultMandantID
        Catch ex As Exception
            If rs.State <> 0 Then rs.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Input is cut to 255 characters, and each character is mapped using a key that depends only
    ''' on its 1-based position.
    ''' </summary>
    Function MakeScrambleUnDo(ByVal Scramble As String) As String
        If Len(Scramble) > 255 Then Scramble = Left(Scramble, 255)
        Dim xorKey As Integer
        Dim ciBase As Integer = 100
        Dim UnScrambleZeichen As Integer
        Dim ReturnWert As String = ""
        Dim charCode As String

        For UnScrambleZeichen = 1 To Len(Scramble)
            ' The key is ((position + 100) mod 32) + 224, so it stays in 224–255; position 1 gives
            ' 101 mod 32 = 5, then 229.
            xorKey = UnScrambleZeichen + ciBase
            xorKey = xorKey Mod 32
            xorKey = xorKey + 256 - 32
            charCode = Asc(Mid(Scramble, UnScrambleZeichen, 1))
            ' charCode is declared String but is used as a number here through implicit
            ' conversions allowed by Option Strict Off.
            charCode = (CLng(charCode) Xor xorKey) - ciBase
            charCode = CDbl(charCode) Mod 256
            ' After XOR and subtracting the base, the value is reduced mod 256 and raised by 256
            ' until positive, so it ends up between 1 and 256.
            While Not charCode > 0
                charCode = CDbl(charCode) + 256
            End While

            ReturnWert = ReturnWert & Chr(charCode)
        Next UnScrambleZeichen

        MakeScrambleUnDo = ReturnWert
    End Function

    ''' <summary>
    ''' Returns objDefault when the row is missing, the value is null, or the query fails; a failure
    ''' is also logged.
    ''' </summary>
    Function GetIniWertDB(ByVal strSection As String, ByVal strKeyword As String, ByVal objDefault As Object) As Object
        Dim check_values_rs As New Recordset
        Dim sQuery As String
        Dim tempValue As Object

        Try
            sQuery = "select cfgvalue from CFG where [section] = '" & Replace(strSection, "'", "''") & "' and keyword = '" & Replace(strKeyword, "'", "''") & "'"
            check_values_rs.Open(sQuery, CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
            If Not check_values_rs.EOF Then
                If Not check_values_rs.EOF Then
                    tempValue = not_null(check_values_rs.Fields("cfgvalue").Value, objDefault)
                Else
                    tempValue = objDefault
                End If
            Else
                'Section or Key not available
                tempValue = objDefault
            End If
            check_values_rs.Close()
        Catch ex As Exception
            Log.LogError(ex, "GetIniWertDB", True)
            tempValue = objDefault
        End Try

        Return tempValue
    End Function

    ''' <summary>
    ''' Returns the first vernum in descending order as a string, or "1.00.00" when VER is empty;
    ''' errors are not caught.
    ''' </summary>
    Function get_DBVersion() As String
        Dim DBVersion_rs As New Recordset

        DBVersion_rs.Open("SELECT vernum from VER order by vernum desc", CDB, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
        If Not DBVersion_rs.EOF Then
            get_DBVersion = CStr(not_null(DBVersion_rs.Fields("vernum").Value, ""))
        Else
            get_DBVersion = "1.00.00"
        End If
        DBVersion_rs.Close()
    End Function

    ''' <summary>
    ''' Same lookup as GetIniWertDB but read-only and forward-only, and failures return the default
    ''' without being logged.
    ''' </summary>
    Function readCFG(ByVal strSection As String, ByVal strKeyword As String, ByVal objDefault As Object) As Object
        Dim tempValue As Object = Nothing
        Dim check_values_rs As New Recordset
        Dim sQuery As String

        Try
            tempValue = objDefault
            sQuery = "select cfgvalue from CFG where [section] = '" & Replace(strSection, "'", "''") & "' and keyword = '" & Replace(strKeyword, "'", "''") & "'"
            check_values_rs.Open(sQuery, CDB, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            If Not check_values_rs.EOF Then
                tempValue = not_null(check_values_rs.Fields("cfgvalue").Value, objDefault)
            End If
            check_values_rs.Close()
        Catch

        End Try
        Return tempValue
    End Function

End Module
