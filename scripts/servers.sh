#!/usr/bin/env bash
# "start [script.sql …]": MariaDB on a temporary data folder, then the SQL Server stand-in on 127.0.0.1:$SQL_PORT
# in front of it, running the given T-SQL scripts at start. "stop": stops both. Build the stand-in first.
set -euo pipefail
cd "$(dirname "$0")/.."
dir=${SQL_DIR:-/tmp/backend-sql}
port=${SQL_PORT:-14330}
stop() {
  for p in "$dir/sqlserver.pid" "$dir/mariadb.pid"; do
    [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true
    rm -f "$p"
  done
}
stop
[ "${1:-}" = start ] || exit 0
shift
rm -rf "$dir" && mkdir -p "$dir"
mariadb-install-db --user=root --datadir="$dir/data" --auth-root-authentication-method=normal --lower-case-table-names=1 >"$dir/install.log" 2>&1
mariadbd --user=root --datadir="$dir/data" --socket="$dir/mariadb.sock" --pid-file="$dir/mariadb.pid" \
  --skip-networking --lower-case-table-names=1 >"$dir/mariadb.log" 2>&1 &
for _ in $(seq 60); do mariadb -S "$dir/mariadb.sock" -uroot -e "CREATE DATABASE IF NOT EXISTS Ahora" 2>/dev/null && break; sleep 0.5; done
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$port" \
  "Server=$dir/mariadb.sock;Protocol=Unix;User ID=root;Database=Ahora" "$@" >"$dir/sqlserver.log" 2>&1 &
echo $! >"$dir/sqlserver.pid"
for _ in $(seq 60); do grep -q Escuchando "$dir/sqlserver.log" && exit 0; sleep 0.5; done
cat "$dir/sqlserver.log" >&2
exit 1
