#!/bin/bash
# Builds everything, starts what is not running yet (PostgreSQL with the schema, the SQL Server
# stand-in, Xvfb), then runs the tests or the example host:
#   ./run.sh test                             (loads the schema and the test data anew)
#   ./run.sh host DOKUMENTID DOKUMENTTYPNR
set -e
cd "$(dirname "$0")"
export DISPLAY=${DISPLAY:-:99} PGPASSWORD=edoka PGOPTIONS=--client-min-messages=warning LD_LIBRARY_PATH=$PWD/stubs/user32
psql="psql -h 127.0.0.1 -U edoka -d edoka -q -v ON_ERROR_STOP=1"

gcc -shared -fPIC -o stubs/user32/libuser32.so stubs/user32/user32.c -lX11
for project in tests/Tests.vbproj examples/Host/FiVoHost.vbproj stubs/sqlserver/SqlServerStandIn.vbproj; do
  dotnet build -nologo -v q -clp:ErrorsOnly "$project"
done

pg_lsclusters -h | grep -q online || pg_ctlcluster 15 main start
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'edoka'\"" | grep -q 1 ||
  su postgres -c "psql -q -c \"CREATE ROLE edoka LOGIN PASSWORD 'edoka'\" -c 'CREATE DATABASE edoka OWNER edoka'"
if [ "$1" = test ]; then
  $psql -f db/schema.sql -f tests/seed.sql
else
  $psql -tAc "SELECT to_regclass('dbo.dokument')" | grep -q dokument || $psql -f db/schema.sql
fi

if ! (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
  nohup dotnet stubs/sqlserver/bin/Debug/net10.0/SqlServerStandIn.dll 14330 \
    "Host=127.0.0.1;Username=edoka;Password=edoka;Database=edoka" >/tmp/sqlserver-standin.log 2>&1 &
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
fi
if ! xdotool getdisplaygeometry >/dev/null 2>&1; then
  Xvfb "$DISPLAY" -screen 0 1280x1024x24 >/dev/null 2>&1 &
  for i in $(seq 50); do xdotool getdisplaygeometry >/dev/null 2>&1 && break; sleep 0.2; done
fi

case "$1" in
  test) mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
          tests/bin/Debug/net48/Tests.dll -noshadow -parallel none ;;
  host) shift; mono examples/Host/bin/Debug/net48/FiVoHost.exe "$@" ;;
esac
