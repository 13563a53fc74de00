#!/usr/bin/env bash
# Starts, each only when it is not running yet, the stand-ins that the program and its tests need
# on this machine: MariaDB (its own data folder, loopback only) with the ERP database and the user
# that src/App.config names and the schema of erp.sql; the SQL Server stand-in (SqlServer/) in
# front of it on the port of the Server setting; and the mail server (Debian's python3-aiosmtpd)
# on the host and port of the mailSettings section, keeping what it receives in $ERP_DATA/mail.
# It also registers the service of the ServiceName setting, stopped, with the service stand-in
# when that one is not registered yet.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
data=${ERP_DATA:-$HOME/.local/share/erp-standins}
config="$here/../src/App.config"
setting() { sed -n "/<setting name=\"$1\"/{n;s/.*<value>\(.*\)<\/value>.*/\1/p}" "$config"; }
service=$(setting ServiceName); server=$(setting Server); bbdd=$(setting BBDD); user=$(setting User); password=$(setting Password)
smtp_host=$(sed -n 's/.*<network host="\([^"]*\)".*/\1/p' "$config")
smtp_port=$(sed -n 's/.*<network .*port="\([0-9]*\)".*/\1/p' "$config")
tds_host=${server%,*}; tds_port=${server##*,}
mariadb_port=${MARIADB_PORT:-3307}
sock="$data/mariadb.sock"
listening() { (exec 3<>"/dev/tcp/$1/$2") 2>/dev/null; }
wait_for() { for _ in $(seq 120); do "$@" && return 0; sleep 0.5; done; echo "timed out: $*" >&2; return 1; }
mkdir -p "$data"

if ! mariadb-admin -S "$sock" -uroot ping >/dev/null 2>&1; then
  [ -d "$data/db" ] || mariadb-install-db --user="$(id -un)" --datadir="$data/db" --auth-root-authentication-method=normal >"$data/install.log"
  nohup mariadbd --user="$(id -un)" --datadir="$data/db" --socket="$sock" --pid-file="$data/mariadb.pid" \
    --bind-address=127.0.0.1 --port="$mariadb_port" --skip-log-bin >"$data/mariadb.log" 2>&1 &
  wait_for mariadb-admin -S "$sock" -uroot ping >/dev/null 2>&1
fi
mariadb -S "$sock" -uroot <<SQL
CREATE DATABASE IF NOT EXISTS \`$bbdd\` CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '$user'@'localhost' IDENTIFIED BY '$password';
CREATE USER IF NOT EXISTS '$user'@'127.0.0.1' IDENTIFIED BY '$password';
GRANT ALL ON \`$bbdd\`.* TO '$user'@'localhost';
GRANT ALL ON \`$bbdd\`.* TO '$user'@'127.0.0.1';
SQL
mariadb -S "$sock" -uroot "$bbdd" <"$here/erp.sql"

if ! listening "$tds_host" "$tds_port"; then
  dotnet build "$here/SqlServer/SqlServer.vbproj" -nologo -v q -o "$data/sqlserver" >"$data/sqlserver-build.log"
  nohup dotnet "$data/sqlserver/SqlServer.dll" "$tds_port" 127.0.0.1 "$mariadb_port" >"$data/sqlserver.log" 2>&1 &
  wait_for listening "$tds_host" "$tds_port"
fi

if ! listening "$smtp_host" "$smtp_port"; then
  nohup /usr/bin/python3 -m aiosmtpd -n -l "$smtp_host:$smtp_port" -c aiosmtpd.handlers.Mailbox "$data/mail" >"$data/mail.log" 2>&1 &
  wait_for listening "$smtp_host" "$smtp_port"
fi
services="${XDG_DATA_HOME:-$HOME/.local/share}/services.txt"
grep -qs "^$service=" "$services" || { mkdir -p "$(dirname "$services")"; printf "\n%s=Stopped\n" "$service" >>"$services"; }
echo "stand-ins running: SQL Server on $server (MariaDB on 127.0.0.1:$mariadb_port), mail on $smtp_host:$smtp_port"
