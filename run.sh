#!/usr/bin/env bash
# Builds, starts, tests and stops cfdiWebFenbevia on 127.0.0.1 (see README.md):
#   ./run.sh start   PostgreSQL with db/ loaded, the SQL Server replacement, the SAT stand-in, a mail
#                    sink, fastcgi-mono-server4 and nginx; then open http://127.0.0.1:8080/Start.aspx
#   ./run.sh test    builds everything, starts it, runs the tests, stops it again
#   ./run.sh stop
set -eu
top=$(cd "$(dirname "$0")" && pwd)
run=/tmp/cfdiweb                       # the folders Web.config names live here
pgbin=/usr/lib/postgresql/15/bin
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

build() {
  dotnet build "$top/src/cfdiWebFenbevia.vbproj" -v q -nologo
  dotnet build "$top/stubs/SqlServer/SqlServer.vbproj" -v q -nologo -o "$run/bin/SqlServer"
  dotnet build "$top/stubs/SatService/SatService.vbproj" -v q -nologo -o "$run/bin/SatService"
}

stop() {
  [ -f "$run/nginx.pid" ] && nginx -c "$run/nginx.conf" -s stop 2>/dev/null || true
  for p in "$run"/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true; rm -f "$p"; done
  [ -d "$run/pg" ] && su postgres -c "$pgbin/pg_ctl -D $run/pg -m fast stop" >/dev/null 2>&1 || true
}

background() { # name, command...
  local name=$1; shift
  nohup "$@" >"$run/$name.log" 2>&1 &
  echo $! >"$run/$name.pid"
}

start() {
  stop
  mkdir -p "$run"/{logs,temp,spool,esquemas,estilos,nginx}
  rm -rf "$run/pg" && mkdir -p "$run/pg" && chown postgres "$run/pg"
  su postgres -c "$pgbin/initdb -D $run/pg -A trust -U postgres -E UTF8" >"$run/initdb.log"
  su postgres -c "$pgbin/pg_ctl -D $run/pg -w -l $run/pg/server.log -o '-p 5433 -h 127.0.0.1 -k /tmp' start" >/dev/null
  psql -q -h 127.0.0.1 -p 5433 -U postgres -c "create database cfdi"
  for f in "$top"/db/*.sql; do psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p 5433 -U postgres -d cfdi -f "$f"; done
  background sqlserver dotnet "$run/bin/SqlServer/SqlServer.dll" 14330 "Host=127.0.0.1;Port=5433;Username=postgres;Database=cfdi"
  background satservice dotnet "$run/bin/SatService/SatService.dll" 8091
  background mail python3 -u -m smtpd -n -c DebuggingServer 127.0.0.1:2525
  background fastcgi fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000
  sed "s#RUNDIR#$run#g; s#WEBROOT#$top/src#g" "$top/nginx.conf" >"$run/nginx.conf"
  nginx -c "$run/nginx.conf"
  for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/Start.aspx && break; sleep 1; done
  echo "cfdiWebFenbevia: http://127.0.0.1:8080/Start.aspx"
}

case "${1:-start}" in
  start) build; start ;;
  stop) stop ;;
  test)
    build
    dotnet build "$top/tests/tests.vbproj" -v q -nologo
    start
    trap stop EXIT
    dotnet test "$top/tests/tests.vbproj" --no-build ;;
esac
