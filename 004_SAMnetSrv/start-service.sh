#!/usr/bin/env bash
# Starts the built service (004_SAMnetSrv/src/bin/Debug/net48/SAMnetSrv.exe, from `dotnet build SAMnet.sln`
# after `make -C stubs/native`) under Mono's mono-service, in the background.
#   bash 004_SAMnetSrv/start-service.sh [--no-daemon] [NAME=VALUE ...]     start
#   bash 004_SAMnetSrv/start-service.sh stop                                stop (SIGTERM: OnStop runs)
# NAME=VALUE is written to the registry before the start: dbServer, dbName and InnoVirtual go to
# HKLM\SOFTWARE\EvtaNex\SAMnetSrv, _LogPathOverride, _MaxFileSize, _MaxRotations and DebugLogging to its
# Logging key. Values not given keep what the registry holds, or the service's defaults ((local),
# evtanex_billing, 0, trace/ beside the exe). The registry is $MONO_REGISTRY_PATH, else /etc/mono/registry.
# Settings: SAMNET_LOCK (lock file holding the service's pid, /tmp/SAMnetSrv.lock); SAMNET_WIN_INI (the
# win.ini-style file the kernel32 stand-in answers GetProfileString from) is passed on.
set -eu
HERE=$(cd "$(dirname "$0")" && pwd)
BIN=$HERE/src/bin/Debug/net48
LOCK=${SAMNET_LOCK:-/tmp/SAMnetSrv.lock}
REG=${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/evtanex/samnetsrv

if [ "${1:-}" = stop ]; then
  [ -f "$LOCK" ] || { echo "not running (no $LOCK)" >&2; exit 1; }
  pid=$(cat "$LOCK"); kill "$pid"
  while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  exit 0
fi

# set_value KEYDIR NAME VALUE: replaces NAME in KEYDIR/values.xml, keeping the other values.
set_value() {
  local f=$1/values.xml type=string kept=""
  mkdir -p "$1"
  [[ $3 =~ ^-?[0-9]+$ ]] && type=int
  [ -f "$f" ] && kept=$(tr '\n' ' ' <"$f" | sed -e 's#</*values>##g' -e 's#</value>#</value>\n#g' | grep -v "name=\"$2\"" || true)
  printf '<values>\n%s\n<value name="%s" type="%s">%s</value>\n</values>\n' "$kept" "$2" "$type" "$3" >"$f"
}

daemon=""
for a in "$@"; do
  case $a in
    --no-daemon) daemon=--no-daemon ;;
    _*=*|DebugLogging=*) set_value "$REG/logging" "${a%%=*}" "${a#*=}" ;;
    *=*) set_value "$REG" "${a%%=*}" "${a#*=}" ;;
    *) echo "unknown argument: $a" >&2; exit 2 ;;
  esac
done

[ -f "$BIN/SAMnetSrv.exe" ] || { echo "build first: make -C stubs/native && dotnet build SAMnet.sln" >&2; exit 1; }
# A stale lock file makes mono-service exit at once without a word.
if [ -f "$LOCK" ] && kill -0 "$(cat "$LOCK")" 2>/dev/null; then echo "already running (pid $(cat "$LOCK"))" >&2; exit 1; fi
rm -f "$LOCK"
export MONO_IOMAP=all
exec mono-service -l:"$LOCK" -d:"$BIN" -n:Service $daemon "$BIN/SAMnetSrv.exe"
