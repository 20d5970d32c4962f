#!/usr/bin/env bash
# Stand-in for SQL Server for this project's runs and tests: stops the TDS listener and the
# private PostgreSQL that iniciar.sh started.
pasta=${SQLSERVER_PASTA:-/tmp/backend-sqlserver}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
pid=$(cat "$pasta/ouvinte.pid" 2>/dev/null)
if [ -n "$pid" ] && grep -qa SqlServerStandIn "/proc/$pid/cmdline" 2>/dev/null; then kill "$pid"; fi
rm -f "$pasta/ouvinte.pid"
if [ -s "$pasta/dados/PG_VERSION" ]; then
    if [ "$(id -u)" = 0 ]; then
        runuser -u postgres -- "$pgbin/pg_ctl" -D "$pasta/dados" -m fast -w stop >/dev/null 2>&1
    else
        "$pgbin/pg_ctl" -D "$pasta/dados" -m fast -w stop >/dev/null 2>&1
    fi
fi
exit 0
