#!/usr/bin/env bash
# One command for everything: bash run.sh test  (install what is missing, start MariaDB and CUPS
# with its PDF printer, create the database, build, run the tests) or bash run.sh example TABLEID.
set -euo pipefail
cd "$(dirname "$0")"
DB=${POS_DB_NAME:-posdb}
export MONO_IOMAP=all

need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v mariadbd >/dev/null || need+=(mariadb-server)
command -v cupsd >/dev/null || need+=(cups)
[ -e /usr/lib/cups/backend/cups-pdf ] || need+=(printer-driver-cups-pdf)
command -v pdftotext >/dev/null || need+=(poppler-utils)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

# MariaDB on localhost; root reaches it through the socket.
if ! mariadb-admin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mariadbd-safe >/dev/null 2>&1 &)
  for _ in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -e "CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos'; GRANT ALL ON *.* TO 'pos'@'localhost';"

# CUPS with the cups-pdf printer standing in for the shop's printers.
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  (cupsd >/dev/null 2>&1 || true)
  for _ in $(seq 30); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 1; done
fi
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF

create_db() {
  mariadb -e "DROP DATABASE IF EXISTS $1; CREATE DATABASE $1 CHARACTER SET utf8mb4;"
  mariadb "$1" < db/schema.sql
}

case "${1:-test}" in
  test)
    create_db "${DB}_test"
    dotnet build tests/WebManageTransaction.Tests.vbproj -c Release -nologo -v q -clp:ErrorsOnly
    POS_CONNECTION_STRING="Server=localhost;Database=${DB}_test;Uid=pos;Pwd=pos;SslMode=None;" mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
      tests/bin/Release/net48/WebManageTransaction.Tests.dll -parallel none
    ;;
  example)
    mariadb -e "SELECT 1 FROM $DB.TableNo LIMIT 1" >/dev/null 2>&1 || { create_db "$DB"; mariadb "$DB" < example/sample-data.sql; }
    dotnet build example/Example.vbproj -c Release -nologo -v q -clp:ErrorsOnly
    POS_CONNECTION_STRING="Server=localhost;Database=$DB;Uid=pos;Pwd=pos;SslMode=None;" mono example/bin/Release/net48/Example.exe "${2:-1}"
    ;;
esac
