#!/usr/bin/env bash
# Starts the result verification page: MariaDB (database, user and schema when missing), the build,
# fastcgi-mono-server4 and nginx on 127.0.0.1. "bash run.sh" prints the page's address;
# "bash run.sh test" then runs the tests in tests/.
set -euo pipefail
cd "$(dirname "$0")"
root=$(pwd)

service mariadb start >/dev/null
for i in $(seq 30); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
if ! mysql -e "USE labresult" 2>/dev/null; then
    mysql -e "CREATE DATABASE labresult; CREATE USER IF NOT EXISTS 'labapp'@'127.0.0.1' IDENTIFIED BY 'labapp'; GRANT ALL ON labresult.* TO 'labapp'@'127.0.0.1';"
    mysql labresult < db/schema.sql
fi

dotnet build src/App.vbproj -nologo -v q

pkill -F /tmp/labresult-nginx/fastcgi.pid -f fastcgi-mono-server4 2>/dev/null || true
if [ -f /tmp/labresult-nginx/nginx.pid ]; then nginx -p "$root/" -c conf/nginx.conf -s stop 2>/dev/null || true; sleep 1; fi
mkdir -p /tmp/labresult-nginx
nohup fastcgi-mono-server4 /applications=/:"$root"/ /socket=tcp:127.0.0.1:9000 > /tmp/labresult-nginx/fastcgi.log 2>&1 &
echo $! > /tmp/labresult-nginx/fastcgi.pid
nginx -p "$root/" -c conf/nginx.conf

page=http://127.0.0.1:8080/src/LR_ResultVerificationHome.aspx?Module=LR
for i in $(seq 60); do curl -sf -o /dev/null "$page" && break; sleep 1; done
echo "Result verification page: $page (sign in first: http://127.0.0.1:8080/stubs/Login.aspx)"

if [ "${1:-}" = "test" ]; then
    dotnet test tests/Tests.vbproj
fi
