#!/usr/bin/env bash
# Runs one manual CPND download by hand: 002's cls_main (as the service creates it) downloads the
# lines of every Cisco site from the call-manager stand-in and prints each extension it reports
# (the checkExtension event, which the service turns into org00 rows).
# Needs the SQL Server stand-in with db/schema.sql loaded into DATABASE (default evtanex_billing) and
# the call-manager stand-in started on this folder's phones.xml:
#   dotnet stubs/CallManagerStandIn/bin/Debug/net10.0/CallManagerStandIn.dll --data stubs/CallManagerStandIn/phones.xml --user axl --password secret
# The sites of phones.xml go into stt once (password "secret", scrambled as the program stores it);
# the download direction is set, and a manual group is added after the start, as a user would.
# Usage: stubs/CallManagerStandIn/cpnd-download.sh [DATABASE]
set -eu
cd "$(dirname "$0")/../.."
export MONO_IOMAP=all
script=$(mktemp --suffix=.cs)
trap 'rm -f "$script"' EXIT
cat >"$script" <<CS
using System.Data.SqlClient;
class Db {
  public static SqlConnection Con = new SqlConnection("Data Source=127.0.0.1;Initial Catalog=${1:-evtanex_billing};User ID=evtanex;Password=x");
  public static object Scalar(string text, params object[] values) {
    var cmd = new SqlCommand(text, Con);
    for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
    return cmd.ExecuteScalar();
  }
  public static void Run(string text, params object[] values) { Scalar(text, values); }
}
Db.Con.Open();
var password = "";
for (int j = 1; j <= 6; j++) password += (char)((("secret"[j - 1] + 100) % 256) ^ (((j + 100) % 32) + 224));
foreach (var adr in new[] { "127.0.0.21", "127.0.0.22" }) {
  if ((int)Db.Scalar("select count(*) from stt where CPNDTcpipAdr = @p0", adr) > 0) continue;
  Db.Run("insert into org01 (orgnum) values (@p0)", adr);
  Db.Run("insert into stt (orgid, rectel, CPNDComTcpip, CPNDTcpipAdr, CPNDTcpipUsr, CPNDTcpipPwd) select id, 'CISCO', @p1, @p3, 'axl', @p2 from org01 where orgnum = @p0", adr, true, password, adr);
}
Db.Run("delete from cfg where keyword = 'CPNDUpdateRichtung' or keyword like 'DataExchangeCPNDTimer%'");
Db.Run("insert into cfg (section, keyword, cfgvalue) values ('System', 'CPNDUpdateRichtung', '0')");
var main = new CiscoSOAP.cls_main("127.0.0.1", "${1:-evtanex_billing}", 1, false, "/tmp/cpnd-download", 30);
main.checkExtension += (string dn, string name, int customer, int site, ref bool ok) => Console.WriteLine(dn + "\t" + name + "\tcustomer " + customer + "\tsite " + site);
Db.Run("insert into cfg (section, keyword, cfgvalue) values ('System', 'DataExchangeCPNDTimerManual', @p0)", DateTime.Now.ToString("yyyyMMddHHmmss") + "|1");
main.makeCPND();
Environment.Exit(0);
CS
csharp -r:002_CiscoSOAP/src/bin/Debug/net48/CiscoSOAP.dll -r:stubs/ADODB/bin/Debug/net48/ADODB.dll -r:System.Data "$script"
