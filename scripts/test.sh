#!/usr/bin/env bash
# Builds every project, starts MariaDB and the SQL Server stand-in, runs all the tests under Mono, stops them.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build Backend.slnx -nologo -v q
trap 'bash scripts/servers.sh stop' EXIT
bash scripts/servers.sh start Servicio/sql/Servicio.sql tests/datos.sql
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/Tests.dll -noshadow
