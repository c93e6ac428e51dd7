#!/usr/bin/env bash
# Builds everything, starts the stand-ins the tests need, runs every test project and prints the
# totals as the last line: "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
make -s -C stubs/native || exit 1
dotnet build SAMnet.sln -nologo -v q -m:1 || exit 1
bash stubs/SqlServerStandIn/start.sh || exit 1
for db in evtanex_billing fenvora_test cisco_test inno_test srv_test; do
  dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll --load db/schema.sql --database "$db" || exit 1
done
passed=0; failed=0; log=$(mktemp)
for p in tests/*/*.Tests.vbproj; do
  timeout 1200 xvfb-run -a dotnet test "$p" --no-build -nologo 2>&1 | tee "$log"
  line=$(grep -E 'Failed: *[0-9]+, Passed: *[0-9]+' "$log" | tail -1)
  if [ -z "$line" ]; then failed=$((failed + 1)); echo "no result from $p"; continue; fi
  failed=$((failed + $(sed -E 's/.*Failed: *([0-9]+).*/\1/' <<<"$line")))
  passed=$((passed + $(sed -E 's/.*Passed: *([0-9]+).*/\1/' <<<"$line")))
done
rm -f "$log"
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
