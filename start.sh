#!/usr/bin/env bash
# Starts the stand-ins from stubs/ (SQL Server and GLS) and the service under nginx and
# fastcgi-mono-server4 on http://127.0.0.1:8080. "./start.sh stop" stops them again.
set -eu
top=$(cd "$(dirname "$0")" && pwd)
run=${RUN_DIR:-/tmp/mivoTo-run}
stop() {
  [ -f "$run/nginx.pid" ] && nginx -c "$run/nginx.conf" -s stop 2>/dev/null || true
  for p in fastcgi stubs; do
    [ -f "$run/$p.pid" ] && kill "$(cat "$run/$p.pid")" 2>/dev/null || true
    rm -f "$run/$p.pid"
  done
  sleep 1
}
stop
[ "${1:-}" = stop ] && exit 0
mkdir -p "$run"
dotnet build "$top/src/mivoTo.vbproj" -v q -nologo > "$run/build.log"
dotnet build "$top/stubs/Server/Server.vbproj" -v q -nologo >> "$run/build.log"
(cd "$top/stubs" && exec dotnet Server/bin/Server.dll 14330 8081 RSSQL="$top/src/App_Data/schema.sql,$top/stubs/seed.sql" C5="$top/stubs/c5.sql") > "$run/stubs.log" 2>&1 &
echo $! > "$run/stubs.pid"
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
sed "s#RUN#$run#g" "$top/stubs/nginx.conf" > "$run/nginx.conf"
nginx -c "$run/nginx.conf"
for i in $(seq 1 120); do
  (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && curl -sf http://127.0.0.1:8080/api/status > /dev/null && { echo "service on http://127.0.0.1:8080"; exit 0; }
  sleep 1
done
echo "the service did not answer; see $run/*.log" >&2
exit 1
