#!/usr/bin/env bash
# Installs what is missing, builds the whole suite and runs every test.
# MariaDB runs on 127.0.0.1 for the tests; an ODBC DSN "UPTEST" points at it.
set -euo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
need=""
for p in mono-complete xvfb xauth mariadb-server odbc-mariadb unixodbc; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && apt-get install -y -qq $need >/dev/null
fi

# MariaDB on loopback, a test database and user.
export UPTEST_DB_HOST=127.0.0.1 UPTEST_DB_PORT=3306 UPTEST_DB_NAME=uptest UPTEST_DB_USER=uptest UPTEST_DB_PASSWORD=uptest UPTEST_ODBC_DSN=UPTEST
if ! mysqladmin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null 2>&1 || (mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &)
  for _ in $(seq 30); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -uroot <<SQL
CREATE DATABASE IF NOT EXISTS uptest;
CREATE DATABASE IF NOT EXISTS uptest_dental;
CREATE USER IF NOT EXISTS 'uptest'@'127.0.0.1' IDENTIFIED BY 'uptest';
CREATE USER IF NOT EXISTS 'uptest'@'localhost' IDENTIFIED BY 'uptest';
GRANT ALL ON *.* TO 'uptest'@'127.0.0.1';
GRANT ALL ON *.* TO 'uptest'@'localhost';
FLUSH PRIVILEGES;
SQL
driver=$(find /usr/lib -name libmaodbc.so | head -1)
grep -q '^\[UPTEST\]' /etc/odbc.ini 2>/dev/null || cat >> /etc/odbc.ini <<INI
[UPTEST]
Driver=$driver
Server=127.0.0.1
Port=3306
Database=uptest
User=uptest
Password=uptest
INI

export MONO_IOMAP=all
dotnet build HL7Suite.sln -nologo -v q
# One test project after the other: both use loopback ports.
rc=0
for t in tests/CSTests/CSTests.csproj tests/VBTests/VBTests.vbproj; do
  xvfb-run -a dotnet test "$t" --no-build -nologo || rc=1
done
exit $rc
