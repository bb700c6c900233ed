#!/usr/bin/env bash
# Starts the example here: builds it, brings up the MariaDB it needs (scripts/mariadb.sh) with the
# library's schema and the example's tables, and runs it under Mono.
set -eu
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
export CYVEZO_DB_NAME=cyvezo_ejemplo
dotnet build example/Ejemplo.vbproj -nologo -v q
bash scripts/mariadb.sh start
bash scripts/mariadb.sh load src/schema.sql example/ejemplo.sql
mono example/bin/Debug/net48/Ejemplo.exe
