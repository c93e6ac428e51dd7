#!/usr/bin/env bash
# Runs one manual CPND download by hand: 003's clsInnovaphone (as the service creates it) pages through
# the users of the PBX stand-in and prints each extension it reports (the CheckExtension event, which
# the service turns into org00 rows).
# Needs the SQL Server stand-in with db/schema.sql loaded into DATABASE (default evtanex_billing) and
# the PBX stand-in started on this folder's users.txt:
#   dotnet stubs/PbxStandIn/bin/Debug/net10.0/PbxStandIn.dll 127.0.0.1:8086 admin SECRET stubs/PbxStandIn/users.txt
# The Innovaphone site row in stt is replaced (password "SECRET", stored scrambled as "RO@^@R") and a
# manual group is added, as a user would.
# Usage: stubs/PbxStandIn/download.sh [DATABASE]
set -eu
cd "$(dirname "$0")/../.."
export MONO_IOMAP=all
script=$(mktemp --suffix=.cs)
trap 'rm -f "$script"' EXIT
cat >"$script" <<CS
using System.Data.SqlClient;
var db = new SqlConnection("Data Source=127.0.0.1;Initial Catalog=${1:-evtanex_billing};User ID=evtanex;Password=x");
db.Open();
Action<string> sql = s => new SqlCommand(s, db).ExecuteNonQuery();
sql("DELETE FROM stt WHERE rectel LIKE 'INNOVAPHONE%'");
sql("DELETE FROM cfg WHERE keyword LIKE 'DataExchangeCPNDTimer%'");
sql("INSERT INTO stt (orgid, rectel, CPNDComTcpip, CPNDTcpipAdr, CPNDTcpipUsr, CPNDTcpipPwd) VALUES (1, 'INNOVAPHONE', 1, '127.0.0.1:8086', 'admin', 'RO@^@R')");
var inno = new Innovaphone_SOAP.clsInnovaphone("127.0.0.1", "${1:-evtanex_billing}", "1", false, "/tmp", false);
inno.CheckExtension += (string number, string name, int site, int customer, ref bool ok) => { Console.WriteLine(number + "\t" + name + "\tsite " + site + "\tcustomer " + customer); ok = true; };
sql("INSERT INTO cfg (section, keyword, cfgvalue) VALUES ('System', 'DataExchangeCPNDTimerManual', '" + DateTime.Now.ToString("yyyyMMddHHmmss") + "01')");
inno.makeCPND();
Environment.Exit(0);
CS
csharp -r:003_InnovaphoneSOAP/src/bin/Debug/net48/InnovaphoneSOAP.dll -r:stubs/ADODB/bin/Debug/net48/ADODB.dll -r:System.Data "$script"
