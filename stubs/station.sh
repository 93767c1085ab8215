#!/usr/bin/env bash
# Brings up what the program needs in place of the station's servers, all private to this work tree
# (.run/): a PostgreSQL cluster with db/schema.sql, the SQL Server stand-in (stubs/SqlServer) on
# 127.0.0.1, and the program's registry settings in Mono's file registry.
#   station.sh start | stop    start or stop them
#   station.sh app             start them, load stubs/samples.sql, run the program, stop them
#   station.sh test            start them, run the tests, stop them
# STATION_PORT (1433) and STATION_PGPORT (54329) choose the ports.
set -eu
top=$(cd "$(dirname "$0")/.." && pwd)
run="$top/.run"
port=${STATION_PORT:-1433}
pgport=${STATION_PGPORT:-54329}
# The cluster lives outside the work tree, where the postgres user can reach it.
pg="${TMPDIR:-/tmp}/correcttblsampling-pg-$pgport"
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
# PostgreSQL refuses to run as root: root runs it as the postgres user.
if [ "$(id -u)" = 0 ]; then aspg="runuser -u postgres --"; pguser=postgres; else aspg=""; pguser=$(id -un); fi
export MONO_IOMAP=all MONO_REGISTRY_PATH="$run/registry"
export STATION_PSQL="psql -q -X -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $pgport -U $pguser -d aws"

start() {
  stop
  rm -rf "$pg" "$run/registry"
  mkdir -p "$pg" "$run/registry/LocalMachine/software/lordabex/aws/config"
  [ -z "$aspg" ] || chown postgres "$pg"
  $aspg "$pgbin/initdb" -A trust -U "$pguser" -D "$pg/data" > "$pg/initdb.log"
  $aspg "$pgbin/pg_ctl" -D "$pg/data" -l "$pg/server.log" -w -o "-c listen_addresses=127.0.0.1 -c port=$pgport -k $pg" start > /dev/null
  psql -q -X -h 127.0.0.1 -p "$pgport" -U "$pguser" -d postgres -c 'CREATE DATABASE aws'
  $STATION_PSQL -f "$top/db/schema.sql" > /dev/null
  dotnet build -nologo -v q -c Release "$top/stubs/SqlServer" -o "$run/sqlserver" > "$run/sqlserver.build.log"
  nohup dotnet "$run/sqlserver/SqlServer.dll" "$port" "Host=127.0.0.1;Port=$pgport;Username=$pguser;Database=aws" > "$run/sqlserver.log" 2>&1 &
  echo $! > "$run/sqlserver.pid"
  for _ in $(seq 50); do grep -q listening "$run/sqlserver.log" && break; sleep 0.2; done
  cat > "$run/registry/LocalMachine/software/lordabex/aws/config/values.xml" <<XML
<values>
<value name="ICSDBConnectionString" type="string">Data Source=127.0.0.1,$port;Initial Catalog=AWS;User ID=aws;Password=aws</value>
<value name="WMOCode" type="string">40754</value>
<value name="GMT" type="string">3.5</value>
<value name="cmbloggerlogs" type="string">60</value>
</values>
XML
}

stop() {
  if [ -f "$run/sqlserver.pid" ]; then kill "$(cat "$run/sqlserver.pid")" 2> /dev/null || true; rm -f "$run/sqlserver.pid"; fi
  if [ -f "$pg/data/postmaster.pid" ]; then $aspg "$pgbin/pg_ctl" -D "$pg/data" -m fast -w stop > /dev/null || true; fi
}

# Runs a command with an X display, starting Xvfb where none is set.
withdisplay() {
  if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a "$@"; fi
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  app)
    trap stop EXIT
    start
    $STATION_PSQL -f "$top/stubs/samples.sql"
    dotnet build -nologo -v q "$top/src"
    withdisplay mono "$top/src/bin/Debug/net48/CorrectTblSampling.exe" ;;
  test)
    trap stop EXIT
    start
    withdisplay dotnet test "$top/tests/CorrectTblSampling.Tests" ;;
  *) echo "usage: $0 start|stop|app|test" >&2; exit 2 ;;
esac
