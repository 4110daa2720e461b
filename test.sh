#!/usr/bin/env bash
# Installs what is missing (Debian), builds the solution and the stand-ins, and runs the tests
# under Mono and Xvfb. Prints "N passed, N failed" at the end.
set -eu
cd "$(dirname "$0")"
need=""
for p in mono-complete xvfb xauth gcc make libx11-dev libxtst-dev unixodbc libsqliteodbc sqlite3 cups-daemon cups-client xdotool; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
dotnet build IXRORIO.slnx -nologo -v q -clp:ErrorsOnly
# The sound stand-in: ALSA's default device writes to a file.
export ALSA_CONFIG_PATH="$PWD/stubs/alsa/asound.conf" IXRORIO_SOUND_FILE="$PWD/tests/bin/sound.raw"
# The Sage Line 50 stand-in: an ODBC DSN over an SQLite file built from its schema.
rm -f stubs/sage/sage50.db && sqlite3 stubs/sage/sage50.db < stubs/sage/schema.sql
export ODBCSYSINI="$PWD/stubs/sage" ODBCINI="$PWD/stubs/sage/odbc.ini"
# Mono's registry: a store under tests/bin, so a run writes nothing into the machine's.
export MONO_REGISTRY_PATH="$PWD/tests/bin/registry"
rm -rf "$MONO_REGISTRY_PATH"
# The SQL Server stand-in: TDS on a free loopback port, its data in tests/bin/sqldata.
rm -rf tests/bin/sqldata tests/bin/sqlserver.port
mono stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe 0 tests/bin/sqldata > tests/bin/sqlserver.port &
sqlserver=$!
trap 'kill $sqlserver 2>/dev/null' EXIT
for i in $(seq 100); do [ -s tests/bin/sqlserver.port ] && break; sleep 0.1; done
export IXRORIO_SQL_SERVER="127.0.0.1,$(head -1 tests/bin/sqlserver.port)"
# Printers: a CUPS queue (nothing listens at its loopback address; the tests send it no job).
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 50); do lpstat -r >/dev/null 2>&1 && break; sleep 0.1; done
lpstat -p IXRORIO_Test >/dev/null 2>&1 || lpadmin -p IXRORIO_Test -E -v ipp://127.0.0.1:9/ipp/print -m raw 2>/dev/null
runner=$(ls ~/.nuget/packages/nunit.consolerunner/3.22.0/tools/nunit3-console.exe)
set +e
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/IXRORIO.Tests.dll \
  --inprocess --noheader --result=TestResult.xml "$@"
set -e
passed=$(grep -o '<test-run [^>]*' TestResult.xml | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*')
failed=$(grep -o '<test-run [^>]*' TestResult.xml | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*')
echo "$passed passed, $failed failed"
[ "$failed" = 0 ]
