#!/usr/bin/env bash
# Starts the service: MariaDB and the SQL Server stand-in with Servicio/sql/Servicio.sql, then AhoraServicio
# under mono-service in the foreground. Stop it with: kill "$(cat /tmp/ahora-servicio.lock)"
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build Backend.slnx -nologo -v q
bash scripts/servers.sh start Servicio/sql/Servicio.sql "$@"
trap 'bash scripts/servers.sh stop' EXIT
export MONO_EVENTLOG_TYPE=local:${EVENTLOG_DIR:-/tmp/ahora-eventlog}
mono-service --no-daemon -l:/tmp/ahora-servicio.lock AhoraServicio/bin/Debug/net48/AhoraServicio.exe
