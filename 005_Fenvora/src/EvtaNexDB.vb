Imports System.Data.SqlClient

''' <summary>
''' Access to the billing database on SQL Server: connections, the configuration table, one kept
''' reader at a time, column values and the date text stored in configuration values.
''' </summary>
Public Class EvtaNexDB

    Private Const m_DbUser As String = "evtanex"
    Private Const m_DbPassword As String = "<DB_PASSWORD>"
    Private Const m_DateFormat As String = "yyyyMMddHHmmss"

    Private m_ConnectionString As String
    Private m_LastError As Exception
    Private m_Reader As SqlDataReader

    Public Sub New(ByVal dbServer As String, ByVal dbName As String)
        m_ConnectionString = "Data Source=" & dbServer & ";Initial Catalog=" & dbName & _
                             ";User ID=" & m_DbUser & ";Password=" & m_DbPassword
    End Sub

    ''' <summary>
    ''' Opens a new connection on every call; the caller closes it. Returns Nothing when the
    ''' connection fails, and GetLastError then gives the reason.
    ''' </summary>
    Public Function GetSqlConnection() As SqlConnection
        Dim sqlConn As SqlConnection = Nothing
        Try
            sqlConn = New SqlConnection(m_ConnectionString)
            sqlConn.Open()
            Return sqlConn
        Catch ex As Exception
            m_LastError = ex
            If sqlConn IsNot Nothing Then sqlConn.Dispose()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The last exception caught by this object.
    ''' </summary>
    Public Function GetLastError() As Exception
        Return m_LastError
    End Function

    ''' <summary>
    ''' Reads a configuration value of a user and a customer (-1 for none). A missing row, a null
    ''' value or an error gives Default.
    ''' </summary>
    Public Function ReadCfg(ByVal Section As String, ByVal Keyword As String, ByVal [Default] As Object, ByVal User As Integer, ByVal Customer As Integer) As Object
        Dim result As Object = [Default]
        Try
            Using sqlConn As SqlConnection = GetSqlConnection()
                If sqlConn Is Nothing Then Return [Default]
                Using sqlCmd As SqlCommand = CfgCommand(sqlConn, "SELECT fld_value FROM tbl_cfg", Section, Keyword, User, Customer)
                    Dim value As Object = sqlCmd.ExecuteScalar()
                    If value IsNot Nothing AndAlso Not IsDBNull(value) Then result = value
                End Using
            End Using
        Catch ex As Exception
            m_LastError = ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Writes a configuration value of a user and a customer (-1 for none): updates the row when
    ''' there is one, otherwise inserts it. Returns False on an error (see GetLastError).
    ''' </summary>
    Public Function WriteCfg(ByVal Section As String, ByVal Keyword As String, ByVal Value As String, ByVal User As Integer, ByVal Customer As Integer) As Boolean
        Try
            Using sqlConn As SqlConnection = GetSqlConnection()
                If sqlConn Is Nothing Then Return False
                Using sqlCmd As SqlCommand = CfgCommand(sqlConn, "UPDATE tbl_cfg SET fld_value = @value", Section, Keyword, User, Customer)
                    sqlCmd.Parameters.AddWithValue("@value", If(Value, String.Empty))
                    If sqlCmd.ExecuteNonQuery() = 0 Then
                        sqlCmd.CommandText = "INSERT INTO tbl_cfg (fld_section, fld_keyword, fld_value, fld_usrid, fld_customerid) " & _
                                             "VALUES (@section, @keyword, @value, @usrid, @customerid)"
                        sqlCmd.ExecuteNonQuery()
                    End If
                End Using
            End Using
            Return True
        Catch ex As Exception
            m_LastError = ex
            Return False
        End Try
    End Function

    Private Function CfgCommand(ByVal sqlConn As SqlConnection, ByVal sql As String, ByVal Section As String, ByVal Keyword As String, ByVal User As Integer, ByVal Customer As Integer) As SqlCommand
        Dim sqlCmd As SqlCommand = sqlConn.CreateCommand()
        sqlCmd.CommandText = sql & " WHERE fld_section = @section AND fld_keyword = @keyword" & _
                             " AND fld_usrid = @usrid AND fld_customerid = @customerid"
        sqlCmd.Parameters.AddWithValue("@section", If(Section, String.Empty))
        sqlCmd.Parameters.AddWithValue("@keyword", If(Keyword, String.Empty))
        sqlCmd.Parameters.AddWithValue("@usrid", User)
        sqlCmd.Parameters.AddWithValue("@customerid", Customer)
        Return sqlCmd
    End Function

    ''' <summary>
    ''' Runs a query on a connection of its own and keeps the reader until CloseReader, which also
    ''' closes that connection. A reader still kept from an earlier call is closed first. Returns
    ''' Nothing on an error (see GetLastError).
    ''' </summary>
    Public Function ExecuteReader(ByVal sql As String, ByVal CmdType As CommandType, Optional ByVal Timeout As Integer = 30) As SqlDataReader
        CloseReader()
        Dim sqlConn As SqlConnection = GetSqlConnection()
        If sqlConn Is Nothing Then Return Nothing
        Try
            Dim sqlCmd As New SqlCommand(sql, sqlConn)
            sqlCmd.CommandType = CmdType
            sqlCmd.CommandTimeout = Timeout
            m_Reader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return m_Reader
        Catch ex As Exception
            m_LastError = ex
            sqlConn.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Closes the reader kept by ExecuteReader and its connection; does nothing when none is kept.
    ''' </summary>
    Public Sub CloseReader()
        If m_Reader Is Nothing Then Exit Sub
        Try
            m_Reader.Close()
        Catch ex As Exception
            m_LastError = ex
        End Try
        m_Reader = Nothing
    End Sub

    ''' <summary>
    ''' The value of a column in the reader's current row, or Default when it is null.
    ''' </summary>
    Public Function GetColumnVal(ByVal Reader As SqlDataReader, ByVal Column As String, ByVal [Default] As Object) As Object
        Dim value As Object = Reader(Column)
        If IsDBNull(value) Then Return [Default]
        Return value
    End Function

    ''' <summary>
    ''' The text a date is stored as: digits only (yyyyMMddHHmmss), so it sorts as a date and
    ''' survives Val. SQLtoDate reads it back.
    ''' </summary>
    Public Function DateToSQL(ByVal Value As Date) As String
        Return Value.ToString(m_DateFormat, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function SQLtoDate(ByVal Value As String) As Date
        Return Date.ParseExact(Value.Trim(), m_DateFormat, Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
