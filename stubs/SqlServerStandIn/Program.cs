// A stand-in for Microsoft SQL Server: a small server speaking TDS 7.4 (enough for Mono's
// System.Data.SqlClient) that hands every statement on to a PostgreSQL 15 database through Npgsql.
// It rewrites only the T-SQL that the project's SQL and SqlCommandBuilder send and PostgreSQL lacks
// (see Sql.Rewrite); parameter values go to PostgreSQL as real parameters.
// Usage:  SqlServerStandIn [--address 127.0.0.1] [--port 1433] [--pg-host 127.0.0.1] [--pg-port 5432] [--pg-user postgres]
//         SqlServerStandIn --load db/schema.sql --database NAME   (re-creates NAME from a T-SQL schema file)
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using Npgsql;

static class Program
{
    static string pgHost = "127.0.0.1", pgUser = "postgres";
    static int pgPort = 5432;
    static readonly HashSet<string> setUp = new();

    // The functions, operator and cast that give PostgreSQL the T-SQL behaviour the rewritten SQL relies on:
    // isnull typed as its first argument, datediff counting boundaries, + between strings, int -> bit.
    const string SetupSql = @"
update pg_cast set castcontext = 'i' where castsource = 'int4'::regtype and casttarget = 'bool'::regtype;
create or replace function tsql_isnull(a anyelement, b anycompatible) returns anyelement language plpgsql immutable as $f$
declare r alias for $0; begin if a is null then r := b; else r := a; end if; return r; end $f$;
create or replace function tsql_isnull(a text, b text) returns text language sql immutable as $f$ select coalesce(a, b) $f$;
create or replace function tsql_datediff(p text, a timestamp, b timestamp) returns int language sql immutable as $f$
select (case when lower(p) in ('day', 'dd', 'd') then extract(epoch from date_trunc('day', b) - date_trunc('day', a)) / 86400
  when lower(p) in ('hour', 'hh') then extract(epoch from date_trunc('hour', b) - date_trunc('hour', a)) / 3600
  when lower(p) in ('minute', 'mi', 'n') then extract(epoch from date_trunc('minute', b) - date_trunc('minute', a)) / 60
  else extract(epoch from date_trunc('second', b) - date_trunc('second', a)) end)::int $f$;
do $d$ begin if not exists (select 1 from pg_operator where oprname = '+' and oprleft = 'text'::regtype and oprright = 'text'::regtype)
  then create operator + (leftarg = text, rightarg = text, function = textcat); end if; end $d$;";

    public static string PgConn(string db) =>
        $"Host={pgHost};Port={pgPort};Username={pgUser};Database={db};Timezone={TimeZoneInfo.Local.Id};Include Error Detail=true";

    // Opens a connection to db and makes sure the T-SQL helpers exist there (once per process and database).
    public static NpgsqlConnection Open(string db)
    {
        for (int attempt = 0; ; attempt++)
        {
            var pg = new NpgsqlConnection(PgConn(db));
            try
            {
                pg.Open();
                lock (setUp)
                    if (setUp.Add(db)) Run(pg, SetupSql);
                    else Run(pg, "select 1"); // a pooled connection cut by a re-load fails here, not later
                return pg;
            }
            catch (Exception e) when (attempt == 0 && !(e is PostgresException p && p.SqlState == "3D000"))
            {
                lock (setUp) setUp.Remove(db);
                NpgsqlConnection.ClearPool(pg);
                pg.Dispose();
            }
        }
    }

    static void Run(NpgsqlConnection pg, string sql)
    {
        using var c = new NpgsqlCommand(sql, pg);
        c.ExecuteNonQuery();
    }

    static int Main(string[] args)
    {
        string address = "127.0.0.1", load = null, database = null;
        int port = 1433;
        for (int i = 0; i + 1 < args.Length; i += 2)
            switch (args[i])
            {
                case "--address": address = args[i + 1]; break;
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--pg-host": pgHost = args[i + 1]; break;
                case "--pg-port": pgPort = int.Parse(args[i + 1]); break;
                case "--pg-user": pgUser = args[i + 1]; break;
                case "--load": load = args[i + 1]; break;
                case "--database": database = args[i + 1]; break;
                default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
            }
        if (load != null || database != null)
        {
            if (load == null || database == null) { Console.Error.WriteLine("--load FILE --database NAME"); return 2; }
            return Load(load, database.ToLowerInvariant());
        }
        var listener = new TcpListener(IPAddress.Parse(address), port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in on {address}:{port}, PostgreSQL at {pgHost}:{pgPort}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
        }
    }

    // (Re)creates database db and runs the T-SQL schema file in it: batches split by GO lines, each
    // statement through the DDL translation of Sql.Rewrite.
    static int Load(string file, string db)
    {
        try
        {
            string text = File.ReadAllText(file);
            using (var pg = new NpgsqlConnection(PgConn("postgres")))
            {
                pg.Open();
                Run(pg, $"drop database if exists \"{db}\" with (force)");
                Run(pg, $"create database \"{db}\"");
            }
            using var con = Open(db);
            foreach (var batch in Regex.Split(text, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                foreach (var st in Sql.Split(Sql.Lex(batch), true))
                {
                    if (Sql.FirstWord(st) is "set" or "use" or "") continue;
                    string sql = Sql.Rewrite(st, null, null, true);
                    try { Run(con, sql); }
                    catch (PostgresException e) { Console.Error.WriteLine($"{file}: {e.MessageText}\n{sql}"); return 1; }
                }
            return 0;
        }
        catch (Exception e) { Console.Error.WriteLine(e.Message); return 1; }
    }
}
