#!/usr/bin/env bash
# Starts the servers on 127.0.0.1 that stand in for the service's hosts: MariaDB for SQL Server
# (database, user and schema as config/configuration.php names them), the web application's
# stand-in, the mail servers and slapd.
set -e
here=$(cd "$(dirname "$0")/.." && pwd)
conf="$here/ElroRix/config/configuration.php"
setting() { sed -n "s/^define('$1', *'\(.*\)');/\1/p" "$conf"; }
run=/var/tmp/elrorix
mkdir -p "$run"

# MariaDB
db="$run/mariadb"
if ! mariadb-admin --socket="$run/mariadb.sock" ping >/dev/null 2>&1; then
  if [ ! -d "$db/mysql" ]; then
    mariadb-install-db --no-defaults --datadir="$db" --user=root --lower-case-table-names=1 >/dev/null
  fi
  mariadbd --no-defaults --datadir="$db" --user=root --bind-address=127.0.0.1 --port="$(setting DBPORT)" \
    --socket="$run/mariadb.sock" --lower-case-table-names=1 --log-error="$run/mariadb.err" >/dev/null 2>&1 &
  for i in $(seq 60); do mariadb-admin --socket="$run/mariadb.sock" ping >/dev/null 2>&1 && break; sleep 1; done
fi
name=$(setting DBNAME) user=$(setting DBUSER) pass=$(setting DBPASS)
mariadb --socket="$run/mariadb.sock" <<SQL
DROP DATABASE IF EXISTS $name;
CREATE DATABASE $name CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '$user'@'127.0.0.1' IDENTIFIED BY '$pass';
CREATE USER IF NOT EXISTS '$user'@'localhost' IDENTIFIED BY '$pass';
GRANT ALL ON $name.* TO '$user'@'127.0.0.1';
GRANT ALL ON $name.* TO '$user'@'localhost';
SQL
mariadb --socket="$run/mariadb.sock" "$name" < "$here/ElroRix/db/schema.sql"

# The web application's stand-in at HTTPURL (stubs/WebApp), recording into $run/webapp.log
if ! pgrep -f WebApp.exe >/dev/null; then
  dotnet build "$here/stubs/WebApp/WebApp.vbproj" -c Release -v q -nologo >/dev/null
  nohup mono "$here/stubs/WebApp/bin/Release/net48/WebApp.exe" "$(setting HTTPURL)" "$run/webapp.log" >/dev/null 2>&1 &
fi

# dovecot (POP3/IMAP mailboxes) and the SMTP server for notifications
bash "$here/scripts/mail.sh"

# slapd with a few people for the directory sync, reset on every run
bash "$here/scripts/ldap.sh"
