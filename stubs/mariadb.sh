#!/usr/bin/env bash
# Stand-in for the SQL Server that the parts call: SQL Server can't be had here. Installs
# MariaDB where it is missing, starts a server of its own (own data folder, localhost only),
# creates the database and user that the shipped bms_conn.cfg names, loads the schema and
# the SendMailMessage stand-in, runs the command it is given, and stops the server again.
# Use: bash stubs/mariadb.sh COMMAND [ARGS...]
set -eu
here=$(cd "$(dirname "$0")" && pwd)
root=$(dirname "$here")
if ! command -v mariadbd >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
data=$(mktemp -d)
sock="$data/mariadb.sock"
mariadb-install-db --no-defaults --datadir="$data/db" --user="$(id -un)" --auth-root-authentication-method=normal >"$data/install.log" 2>&1 ||
  { cat "$data/install.log"; exit 1; }
mariadbd --no-defaults --datadir="$data/db" --socket="$sock" --bind-address=127.0.0.1 --port=3306 \
  --user="$(id -un)" --log-error="$data/error.log" 2>>"$data/error.log" &
pid=$!
trap 'kill "$pid"; wait "$pid" || true; rm -rf "$data"' EXIT
for _ in $(seq 60); do
  mariadb-admin --no-defaults --socket="$sock" -uroot ping >/dev/null 2>&1 && break
  kill -0 "$pid" 2>/dev/null || { cat "$data/error.log"; exit 1; }
  sleep 0.5
done
{
  echo "CREATE DATABASE bms; CREATE USER 'bms'@'localhost' IDENTIFIED BY 'bms'; GRANT ALL ON bms.* TO 'bms'@'localhost'; USE bms;"
  cat "$root/DataAccess/schema.sql" "$root/DataAccess/sample.sql" "$here/SendMailMessage.sql"
} | mariadb --no-defaults --socket="$sock" -uroot
"$@"
