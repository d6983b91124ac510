#!/bin/bash
# Stand-in setup for what AUServerNet expects of a Windows server, then runs the command given:
# a PostgreSQL 15 cluster of its own on 127.0.0.1:5433 (as the postgres user) holding the application
# database au made anew from src/AUServerNet.sql, the SQL Server stand-in stubs/SqlServer on
# 127.0.0.1:1433 pointed at it, and in Mono's registry the values that OnStart reads.
set -euo pipefail
cd "$(dirname "$0")/.."
RUN=/tmp/auservernet
PG=/usr/lib/postgresql/15/bin
mkdir -p "$RUN/app/Data" "$RUN/log"
chmod 755 "$RUN"

if ! runuser -u postgres -- "$PG/pg_ctl" status -D "$RUN/pg" >/dev/null 2>&1; then
    if [ ! -d "$RUN/pg" ]; then
        install -d -o postgres "$RUN/pg"
        runuser -u postgres -- "$PG/initdb" -D "$RUN/pg" -A trust -U postgres >/dev/null
    fi
    runuser -u postgres -- "$PG/pg_ctl" start -w -D "$RUN/pg" -l "$RUN/pg/log" \
        -o "-h 127.0.0.1 -p 5433 -k $RUN/pg"
fi
PSQL="env PGOPTIONS=-cclient_min_messages=warning psql -q -h 127.0.0.1 -p 5433 -U postgres -v ON_ERROR_STOP=1"
$PSQL -d postgres -c "drop database if exists au with (force)" -c "create database au"
$PSQL -d au -f src/AUServerNet.sql

if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
    dotnet build stubs/SqlServer -o "$RUN/sqlserver" >/dev/null
    nohup dotnet "$RUN/sqlserver/SqlServer.dll" 1433 \
        "Host=127.0.0.1;Port=5433;Username=postgres;Database=au;Pooling=false" >"$RUN/sqlserver.log" 2>&1 &
    for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi

csharp -e "
var m = @\"HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\AUServerNet\\\";
Microsoft.Win32.Registry.SetValue(@\"HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\AUServerNet03\", \"Description\", \"AUServerNet\");
Microsoft.Win32.Registry.SetValue(m + \"Application Paths\", \"Data\", \"$RUN/app\");
Microsoft.Win32.Registry.SetValue(m + \"Debug\", \"AUServer Debug\", \"1\");
Microsoft.Win32.Registry.SetValue(m + \"Debug\", \"AUServer LogPath\", \"$RUN/log\");
Microsoft.Win32.Registry.SetValue(m + \"Network Connection\", \"Server\", \"127.0.0.1,1433\");
Microsoft.Win32.Registry.SetValue(m + \"Network Connection\", \"Application Database\", \"au\");
Microsoft.Win32.Registry.SetValue(m + \"Network Connection\", \"Database UID\", \"sa\");"

exec "$@"
