#!/usr/bin/env bash
# Stand-in for SQL Server for this project's runs and tests: starts Debian's PostgreSQL in a private
# data folder (unix socket only, no TCP), (re)creates the database "backend" from compat.sql,
# db/*.sql and stubs/sqlserver/dados*.sql (name order), then (re)starts the TDS listener on
# 127.0.0.1:$SQLSERVER_PORT (14330) that hands the programs' T-SQL to it. Returns when it answers.
set -euo pipefail
aqui=$(cd "$(dirname "$0")" && pwd)
raiz=$(cd "$aqui/../.." && pwd)
porta=${SQLSERVER_PORT:-14330}
pasta=${SQLSERVER_PASTA:-/tmp/backend-sqlserver}
pgporta=${SQLSERVER_PG_PORT:-54330}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
usuario=postgres
como() { if [ "$(id -u)" = 0 ]; then runuser -u "$usuario" -- "$@"; else "$@"; fi; }
if [ "$(id -u)" != 0 ]; then usuario=$(id -un); fi

mkdir -p "$pasta"
chmod 755 "$pasta"
chown "$usuario" "$pasta"
if [ ! -s "$pasta/dados/PG_VERSION" ]; then
    rm -rf "$pasta/dados"
    mkdir -p "$pasta/dados" "$pasta/sock"
    chown "$usuario" "$pasta/dados" "$pasta/sock"
    como "$pgbin/initdb" -D "$pasta/dados" -U postgres -A trust -E UTF8 --locale=C >"$pasta/initdb.log"
fi
if ! como "$pgbin/pg_ctl" -D "$pasta/dados" status >/dev/null 2>&1; then
    como "$pgbin/pg_ctl" -D "$pasta/dados" -l "$pasta/postgresql.log" -w \
        -o "-c listen_addresses='' -k $pasta/sock -p $pgporta" start >/dev/null
fi
export PGOPTIONS="-c client_min_messages=warning"
psql=("$pgbin/psql" -h "$pasta/sock" -p "$pgporta" -U postgres -q -v ON_ERROR_STOP=1)
"${psql[@]}" -d postgres -c "DROP DATABASE IF EXISTS backend WITH (FORCE)" -c "CREATE DATABASE backend"
for f in "$aqui/compat.sql" "$raiz"/db/*.sql "$aqui"/dados*.sql; do
    [ -f "$f" ] && "${psql[@]}" -d backend -f "$f" >/dev/null
done

# The TDS listener (net10.0, VB): build when needed, then restart it.
pid=$(cat "$pasta/ouvinte.pid" 2>/dev/null || true)
if [ -n "$pid" ] && grep -qa SqlServerStandIn "/proc/$pid/cmdline" 2>/dev/null; then
    kill "$pid"
    while kill -0 "$pid" 2>/dev/null; do sleep 0.1; done
fi
rm -f "$pasta/ouvinte.pid"
dotnet build "$aqui/SqlServerStandIn.vbproj" -nologo -v q -c Release -o "$pasta/bin" >"$pasta/build.log" 2>&1 || { cat "$pasta/build.log" >&2; exit 1; }
SQLSERVER_PORT=$porta PG_CONEXAO="Host=$pasta/sock;Port=$pgporta;Username=postgres;Database=backend;Pooling=false" \
    nohup dotnet "$pasta/bin/SqlServerStandIn.dll" "$raiz/db" >"$pasta/ouvinte.log" 2>&1 &
echo $! >"$pasta/ouvinte.pid"
for _ in $(seq 1 100); do
    if (exec 3<>"/dev/tcp/127.0.0.1/$porta") 2>/dev/null; then exit 0; fi
    sleep 0.2
done
echo "SQL Server stand-in did not answer on 127.0.0.1:$porta (see $pasta/ouvinte.log)" >&2
exit 1
