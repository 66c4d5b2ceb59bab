#!/usr/bin/env bash
# Serves the site on http://127.0.0.1:8093/: builds it, makes the membership database from
# src/App_Data/aspnetdb.sql when missing, starts fastcgi-mono-server4 on 127.0.0.1:9093 from
# inside src and nginx in front of it. Does nothing where the site already answers.
set -euo pipefail
part=$(cd "$(dirname "$0")/.." && pwd)
(exec 3<>/dev/tcp/127.0.0.1/8093) 2>/dev/null && { echo "Site already on http://127.0.0.1:8093/"; exit 0; }

dotnet build -v q -nologo "$part/src/ModalPopupExtenderRenderProblem.csproj" >/dev/null
[ -f "$part/src/App_Data/aspnetdb.sqlite" ] || sqlite3 "$part/src/App_Data/aspnetdb.sqlite" <"$part/src/App_Data/aspnetdb.sql"
mkdir -p "$part/run"
cd "$part/src"
nohup fastcgi-mono-server4 /applications=/:"$part/src" /socket=tcp:127.0.0.1:9093 >"$part/run/fastcgi.log" 2>&1 &
echo $! >"$part/run/fastcgi.pid"
until (exec 3<>/dev/tcp/127.0.0.1/9093) 2>/dev/null; do sleep 0.2; done
nginx -p "$part/" -c host/nginx.conf
echo "Site on http://127.0.0.1:8093/"
