Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports SAMnetSrv

''' <summary>
''' The srv_test database, and the globals that Service.Main and OnStart set, for tests that call
''' the service's code in this process. The registry lives in a temporary MONO_REGISTRY_PATH.
''' </summary>
Friend Module Srv
    Friend Const ConnStr As String = "Data Source=127.0.0.1;Initial Catalog=srv_test;User ID=evtanex;Password=x"
    Friend ReadOnly Root As String = FindRoot()
    Friend ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "srv-" & Guid.NewGuid().ToString("N"))
    Friend Const Key As String = "HKEY_LOCAL_MACHINE\SOFTWARE\EvtaNex\SAMnetSrv\"

    Private Function FindRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(d, "SAMnet.sln"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function

    ''' <summary>Empties the tables the tests fill; the registry and log go to a fresh folder.</summary>
    Friend Sub Reset()
        For Each t As String In {"org00", "stt", "css", "cpnd", "org01", "org02", "org03"}
            Sql("DELETE FROM " & t)
        Next
        Sql("DELETE FROM cfg WHERE keyword <> 'SiteTableId'")
        Sql("DELETE FROM tbl_customer WHERE id <> (SELECT min(id) FROM tbl_customer)")
        Directory.CreateDirectory(Dir)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Dir, "reg"))
        Environment.SetEnvironmentVariable("SAMNET_WIN_INI", Nothing)
        gLogPath = Path.Combine(Dir, Guid.NewGuid().ToString("N")) & "/"
        evtanexAppInfo = New Fenvora.EvtaNexAppInfos(GetType(Service).Assembly)
        initLogger(gLogPath & "SAMnetSrv.log", 50, 30)
    End Sub

    ''' <summary>The globals OnStart sets before the timer starts, without the SOAP objects.</summary>
    Friend Sub Globals()
        evtanexDB = New Fenvora.EvtaNexDB("127.0.0.1", "srv_test")
        gSiteTableID = 1
        get_DBVersion()
        gtliz45 = LoadLizInfo45()
        DEFAULT_EXTENSION = getDEfaultNST_settings()
    End Sub

    Friend Function Customer() As Integer
        Return Sql("SELECT min(id) FROM tbl_customer")
    End Function

    Friend Sub Cfg(ByVal keyword As String, ByVal value As String, Optional ByVal customerid As Integer = -1)
        Sql("INSERT INTO cfg (section, keyword, cfgvalue, customerid) VALUES ('System', @p0, @p1, @p2)", keyword, value, customerid)
    End Sub

    ''' <summary>What the service has logged so far (its logger writes from a 1 ms timer).</summary>
    Friend Function LogText() As String
        Threading.Thread.Sleep(200)
        Dim f As String = gLogPath & "SAMnetSrv.log"
        Return If(File.Exists(f), ReadLog(f), "")
    End Function

    ''' <summary>The first row's values joined by "|" (null as empty).</summary>
    Friend Function Row(ByVal text As String) As String
        Using c As New SqlConnection(ConnStr), cmd As New SqlCommand(text, c)
            c.Open()
            Using r As SqlDataReader = cmd.ExecuteReader()
                r.Read()
                Return String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i)))
            End Using
        End Using
    End Function

    Friend Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using c As New SqlConnection(ConnStr), cmd As New SqlCommand(text, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module
