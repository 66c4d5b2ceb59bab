#!/usr/bin/env bash
# Installs what is missing, starts what the tests need, builds every part and runs all tests.
set -euo pipefail
cd "$(dirname "$0")"

packages="mono-devel mono-4.0-service postgresql mono-fastcgi-server4 nginx-light libmono-sqlite4.0-cil sqlite3"
missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing
fi

# 002's database listeners: the SQL Server stand-in and PostgreSQL behind it.
bash stubs/SqlServer/start.sh
# 003's site, for its tests over HTTP.
bash 003_ModalPopupExtenderRenderProblem/host/start.sh

dotnet test PrinterTools.sln
