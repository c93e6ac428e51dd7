Imports System.Data
Imports System.Data.SqlClient
Imports Fenvora
Imports Xunit

' EvtaNexDB against the database fenvora_test (db/schema.sql) through the SQL Server stand-in.
Public Class EvtaNexDBTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own EvtaNexDB
    ''' on the fenvora_test database.
    ''' </summary>
    Private ReadOnly db As New EvtaNexDB(TestDb.Server, TestDb.Name)

    <Fact>
    Public Sub CfgValuesAreKeptPerCustomerAndGlobal()
        ' cfg rows persist in the shared database, so the section is emptied first and the test
        ' does not depend on what earlier runs left.
        TestDb.Exec("DELETE FROM cfg WHERE section = @p0", "DbTests")
        Assert.True(db.WriteCfg("DbTests", "Key", "old", -1, -1))
        Assert.True(db.WriteCfg("DbTests", "Key", "cust1", -1, 1))
        ' The second write for customer -1 replaces "old" and adds no row, which the count check
        ' at the end proves.
        Assert.True(db.WriteCfg("DbTests", "Key", "global", -1, -1))

        Assert.Equal("global", db.ReadCfg("DbTests", "Key", "dflt", -1, -1))
        Assert.Equal("cust1", db.ReadCfg("DbTests", "Key", "dflt", -1, 1))
        ' Customer 2 has no row of its own and does not fall back to the global row, so the
        ' default comes back.
        Assert.Equal("dflt", db.ReadCfg("DbTests", "Key", "dflt", -1, 2))
        Assert.Equal("dflt", db.ReadCfg("DbTests", "Missing", "dflt", -1, -1))
        Assert.Equal(1, TestDb.Scalar("SELECT count(*) FROM cfg WHERE section = @p0 AND customerid = -1", "DbTests"))
    End Sub

    <Fact>
    Public Sub ReaderGivesValuesAndDefaultForNull()
        TestDb.Exec("DELETE FROM cfg WHERE section = @p0", "DbTests")
        ' Only section and keyword are set, so the value column is empty and GetColumnVal must
        ' return the default for it.
        TestDb.Exec("INSERT INTO cfg (section, keyword) VALUES (@p0, 'Null')", "DbTests")

        ' The reader stays open after ExecuteReader returns; CloseReader on the same EvtaNexDB
        ' closes it, as the last assertion checks.
        Dim rdr As SqlDataReader = db.ExecuteReader("SELECT fld_keyword, fld_value FROM tbl_cfg WHERE fld_section = 'DbTests'", CommandType.Text)
        Assert.True(rdr.Read())
        Assert.Equal("Null", db.GetColumnVal(rdr, "fld_keyword", "dflt"))
        Assert.Equal("dflt", db.GetColumnVal(rdr, "fld_value", "dflt"))
        db.CloseReader()
        Assert.True(rdr.IsClosed)
    End Sub

    <Fact>
    Public Sub StoredDateTextSurvivesVal()
        Dim stamp As New Date(2026, 12, 16, 1, 2, 3)
        ' The stored text is passed through Val, which reads only its leading number, so the round
        ' trip gives the same second-exact value only while DateToSQL produces plain digits.
        Dim text As String = db.DateToSQL(stamp)

        ' checkCheckinOut_Pending reads the stored text through Val before SQLtoDate.
        Dim maxdt As String = Val(text)
        Assert.Equal(stamp, db.SQLtoDate(maxdt))
    End Sub

    <Fact>
    Public Sub MissingServerGivesNothingAndTheError()
        ' Nothing listens on port 9; the short timeout spares the client's retries.
        Dim absent As New EvtaNexDB("127.0.0.1,9;Connect Timeout=2", TestDb.Name)

        ' When the open fails, GetSqlConnection returns Nothing instead of throwing and keeps the
        ' exception for GetLastError.
        Assert.Null(absent.GetSqlConnection())
        Assert.IsAssignableFrom(Of SqlException)(absent.GetLastError())
    End Sub

End Class

' The test database, reached directly for setting up rows.
Friend Module TestDb
    Public Const Server As String = "127.0.0.1"
    Public Const Name As String = "fenvora_test"

    Private Function Command(ByVal conn As SqlConnection, ByVal sql As String, ByVal values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, conn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    Public Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        ' Each call opens its own connection, and the Using block closes it, so no connection is
        ' held between setup statements.
        Using conn As SqlConnection = New EvtaNexDB(Server, Name).GetSqlConnection()
            Command(conn, sql, values).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using conn As SqlConnection = New EvtaNexDB(Server, Name).GetSqlConnection()
            ' With no rows ExecuteScalar gives Nothing, which CInt turns into 0; a NULL cell
            ' arrives as DBNull and fails the cast.
            Return CInt(Command(conn, sql, values).ExecuteScalar())
        End Using
    End Function
End Module
