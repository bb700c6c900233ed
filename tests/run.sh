#!/usr/bin/env bash
# The test command: builds, brings up MariaDB here when none answers, loads the schema and the
# test tables, runs the xunit tests under Mono and Xvfb, and stops what it started.
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
export CYVEZO_DB_NAME=${CYVEZO_DB_NAME:-cyvezo_test}
export CYVEZO_CONEXION=${CYVEZO_CONEXION:-"server=${CYVEZO_DB_HOST:-127.0.0.1};port=${CYVEZO_DB_PORT:-3307};user id=${CYVEZO_DB_USER:-cyvezo};password=${CYVEZO_DB_PASSWORD:-cyvezo};database=$CYVEZO_DB_NAME;SslMode=None;CharSet=utf8mb4"}
dotnet build tests/cyvezo.Tests.vbproj -c Release -nologo -v q || exit 1
bash scripts/mariadb.sh start || exit 1
trap 'bash scripts/mariadb.sh stop' EXIT
bash scripts/mariadb.sh load src/schema.sql tests/data/pruebas.sql || exit 1
paquetes=$(dotnet nuget locals global-packages -l | sed "s/^global-packages: *//")
runner=${paquetes%/}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Release/net48/cyvezo.Tests.dll -noshadow -parallel none "$@" | tee /tmp/cyvezo-xunit.log
rc=${PIPESTATUS[0]}
# The plain closing line: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' /tmp/cyvezo-xunit.log |
  awk '{t+=$1; e+=$2; f+=$3; s+=$4} END {printf "tests: %d passed, %d failed, %d skipped\n", t-e-f-s, e+f, s}'
exit $rc
