#!/usr/bin/env bash
# Stand-in for Microsoft SQL Server: starts local PostgreSQL 15 and the TDS stand-in
# (stubs/SqlServerStandIn, port 1433, as src/web.config names) that runs each request on database cash.
#   bash stubs/SqlServerStandIn/start.sh            fresh database cash, (re)start the stand-in,
#                                                   then apply every db/*.sql in name order and
#                                                   the try-out rows stubs/tryout-accounting.sql
#   bash stubs/SqlServerStandIn/start.sh --restart  rebuild and restart only the stand-in (data kept)
# Re-apply one file (data kept; drop its tables first if they exist):
#   dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll --apply db/NN-name.sql
# Log: /tmp/uicashweb/sqlstandin.log (STANDIN_LOG=1 also logs each request and its PostgreSQL text).
# PostgreSQL by hand (no password): psql -h 127.0.0.1 -U postgres cash
set -euo pipefail
HERE=$(cd "$(dirname "$0")" && pwd)
ROOT=$(cd "$HERE/../.." && pwd)
RUN=/tmp/uicashweb
SQL_PORT=1433
DLL="$HERE/bin/Debug/net10.0/SqlServerStandIn.dll"
mkdir -p "$RUN"

# PostgreSQL: local connections without password, started once
HBA=/etc/postgresql/15/main/pg_hba.conf
if grep -Eq '(peer|scram-sha-256|md5)\s*$' "$HBA"; then
    sed -i -E 's/(peer|scram-sha-256|md5)\s*$/trust/' "$HBA"
    pg_ctlcluster 15 main reload 2>/dev/null || true
fi
pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start
for i in $(seq 1 30); do pg_isready -q -h 127.0.0.1 && break; sleep 1; done
# each pooled client connection holds a PostgreSQL session
if [ "$(psql -Atq -h 127.0.0.1 -U postgres -c 'SHOW max_connections' postgres)" -lt 300 ]; then
    psql -q -h 127.0.0.1 -U postgres -c 'ALTER SYSTEM SET max_connections = 300' postgres
    pg_ctlcluster 15 main restart
    for i in $(seq 1 30); do pg_isready -q -h 127.0.0.1 && break; sleep 1; done
fi

# stop an earlier stand-in (its pid file, and whatever stand-in still holds the port)
stop_standin() {
    local pids
    pids=$( { cat "$RUN/sqlstandin.pid" 2>/dev/null || true
              ss -ltnpH "sport = :$SQL_PORT" 2>/dev/null | grep -o 'pid=[0-9]*' | cut -d= -f2 || true; } | sort -u)
    for p in $pids; do
        grep -q SqlServerStandIn "/proc/$p/cmdline" 2>/dev/null && kill "$p" 2>/dev/null || true
    done
    rm -f "$RUN/sqlstandin.pid"
    for i in $(seq 1 20); do ss -ltnH "sport = :$SQL_PORT" | grep -q . || break; sleep 0.5; done
}
stop_standin

if [ "${1:-}" != "--restart" ]; then
    psql -q -h 127.0.0.1 -U postgres -c 'DROP DATABASE IF EXISTS cash WITH (FORCE)' postgres
    psql -q -h 127.0.0.1 -U postgres -c "CREATE DATABASE cash ENCODING 'UTF8' TEMPLATE template0" postgres
fi

dotnet build "$HERE/SqlServerStandIn.vbproj" -nologo -v q | grep -E ' error |rror\(s\)' || true
nohup dotnet "$DLL" >> "$RUN/sqlstandin.log" 2>&1 &
echo $! > "$RUN/sqlstandin.pid"
for i in $(seq 1 60); do
    (echo > "/dev/tcp/127.0.0.1/$SQL_PORT") 2>/dev/null && break
    sleep 1
done
echo "SQL Server stand-in on 127.0.0.1:$SQL_PORT (log $RUN/sqlstandin.log)"

if [ "${1:-}" != "--restart" ]; then
    for f in "$ROOT"/db/*.sql "$ROOT"/stubs/tryout-accounting.sql; do
        dotnet "$DLL" --apply "$f" || echo "FAILED to apply $f (see above)"
    done
fi
