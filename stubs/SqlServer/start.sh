#!/usr/bin/env bash
# Starts the SQL Server stand-in and the PostgreSQL behind it, idempotently: installs postgresql
# when missing, starts it, makes the printmon role and database that the service's app.config
# names, loads the printer monitor's schema, builds the stand-in and starts it in the background
# on 127.0.0.1:${1:-1433} unless something already listens there. Run as root.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${1:-1433}

if ! dpkg -s postgresql >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql
fi
cluster=$(pg_lsclusters --no-header | awk 'NR == 1 { print $1 " " $2 }')
pg_ctlcluster $cluster start >/dev/null 2>&1 || true
until pg_isready -q -h 127.0.0.1; do sleep 1; done

psql_admin() { su postgres -c "psql -v ON_ERROR_STOP=1 -qAt $*"; }
[ "$(psql_admin "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'printmon'\"")" = 1 ] ||
  psql_admin "-c \"CREATE ROLE printmon LOGIN PASSWORD 'printmon'\""
[ "$(psql_admin "-c \"SELECT 1 FROM pg_database WHERE datname = 'printmon'\"")" = 1 ] ||
  psql_admin "-c \"CREATE DATABASE printmon OWNER printmon\""
PGPASSWORD=printmon PGOPTIONS="-c client_min_messages=warning" psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U printmon -d printmon \
  -f "$here/../../002_PrinterMonitorService/src/PrinterMonitorDatabase.sql"

if ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  dotnet build -v q -nologo "$here/SqlServer.csproj" >/dev/null
  nohup dotnet "$here/bin/Debug/net10.0/SqlServer.dll" "$port" >"$here/SqlServer.log" 2>&1 &
  until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
fi
echo "SQL Server stand-in on 127.0.0.1:$port, PostgreSQL database printmon"
