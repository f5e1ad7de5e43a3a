#!/usr/bin/env bash
# Installs MariaDB from Debian's packages when it is missing, starts it on 127.0.0.1 with its data
# in a temporary folder, creates the database and user that src/LORDETRAFRW.config names, and loads
# every file of src/Database/. Leaves the server running; safe to run twice.
set -eu
export PATH="$PATH:/usr/sbin:/sbin"
cd "$(dirname "$0")/.."
cnstr=$(grep -o 'key="ConnectionString" value="[^"]*"' src/LORDETRAFRW.config | sed 's/.*value="//; s/"$//')
setting() { echo "$cnstr" | tr ';' '\n' | sed -n "s/^$1=//p"; }
port=$(setting Port); db=$(setting Database); user=$(setting 'User ID'); pass=$(setting Password)
data="${TMPDIR:-/tmp}/lordetra-mariadb"
sock="$data/mysqld.sock"

if ! command -v mariadbd >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
if ! mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1; then
  if [ ! -d "$data/db/mysql" ]; then
    mkdir -p "$data"
    mariadb-install-db --user=root --datadir="$data/db" --auth-root-authentication-method=socket >/dev/null
  fi
  nohup mariadbd --user=root --datadir="$data/db" --socket="$sock" --port="$port" \
    --bind-address=127.0.0.1 --pid-file="$data/mysqld.pid" >"$data/mysqld.log" 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb --socket="$sock" -uroot <<SQL
CREATE DATABASE IF NOT EXISTS \`$db\`;
CREATE USER IF NOT EXISTS '$user'@'127.0.0.1' IDENTIFIED BY '$pass';
CREATE USER IF NOT EXISTS '$user'@'localhost' IDENTIFIED BY '$pass';
GRANT ALL ON \`$db\`.* TO '$user'@'127.0.0.1';
GRANT ALL ON \`$db\`.* TO '$user'@'localhost';
SQL
for f in src/Database/*.sql; do
  mariadb --socket="$sock" -uroot "$db" < "$f"
done
echo "MariaDB is up on 127.0.0.1:$port (data in $data)"
