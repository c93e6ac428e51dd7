#!/usr/bin/env bash
# Starts the SQL Server stand-in: a PostgreSQL 15 server from Debian's packages (own data directory,
# trust authentication, 127.0.0.1 only) and the TDS stand-in on 127.0.0.1:1433 in the background.
# Idempotent: what already runs is left running.   Stop both with: start.sh stop
# Settings: SAMNET_PGDATA (/tmp/samnet-pg), SAMNET_PGPORT (5432), SAMNET_TDSPORT (1433), SAMNET_RUN (/tmp/samnet-sqlstandin)
set -eu
HERE=$(cd "$(dirname "$0")" && pwd)
PGBIN=/usr/lib/postgresql/15/bin
PGDATA=${SAMNET_PGDATA:-/tmp/samnet-pg}
PGPORT=${SAMNET_PGPORT:-5432}
TDSPORT=${SAMNET_TDSPORT:-1433}
RUN=${SAMNET_RUN:-/tmp/samnet-sqlstandin}
DLL=$HERE/bin/Debug/net10.0/SqlServerStandIn.dll
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; } # root runs PostgreSQL as postgres
answers() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

if [ "${1:-}" = stop ]; then
  if [ -f "$RUN/standin.pid" ]; then kill "$(cat "$RUN/standin.pid")" 2>/dev/null || true; rm -f "$RUN/standin.pid"; fi
  if [ -f "$PGDATA/postmaster.pid" ]; then as_pg "$PGBIN/pg_ctl" -D "$PGDATA" -m fast -w stop || true; fi
  exit 0
fi

mkdir -p "$RUN"
if ! as_pg "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then
  if [ ! -f "$PGDATA/PG_VERSION" ]; then
    mkdir -p "$PGDATA"; [ "$(id -u)" != 0 ] || chown postgres: "$PGDATA"; chmod 700 "$PGDATA"
    as_pg "$PGBIN/initdb" -D "$PGDATA" -U postgres -A trust -E UTF8 --locale=C.UTF-8 >"$RUN/initdb.log"
  fi
  if answers "$PGPORT"; then echo "port $PGPORT is taken by another server: set SAMNET_PGPORT" >&2; exit 1; fi
  as_pg "$PGBIN/pg_ctl" -D "$PGDATA" -l "$PGDATA/server.log" -w -t 60 \
    -o "-c listen_addresses=127.0.0.1 -p $PGPORT -c unix_socket_directories=$PGDATA" start >/dev/null
fi

if ! answers "$TDSPORT"; then
  [ -f "$DLL" ] || dotnet build "$HERE/SqlServerStandIn.csproj" -nologo -v q >/dev/null
  nohup dotnet "$DLL" --address 127.0.0.1 --port "$TDSPORT" --pg-port "$PGPORT" >>"$RUN/standin.log" 2>&1 &
  echo $! >"$RUN/standin.pid"
  for _ in $(seq 1 60); do answers "$TDSPORT" && break; sleep 0.5; done
  answers "$TDSPORT" || { echo "SQL Server stand-in did not start, see $RUN/standin.log" >&2; exit 1; }
fi
