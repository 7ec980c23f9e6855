#!/usr/bin/env bash
# Builds everything and runs all tests against a local MariaDB. Installs MariaDB from Debian's
# packages when it is absent, starts it when it is not running, and creates the test user
# (pos/pos, allowed on the databases pos_test and pos_example).
set -euo pipefail
cd "$(dirname "$0")/.."
sudo=""
[ "$(id -u)" = 0 ] || sudo="sudo"
if ! dpkg -s mariadb-server >/dev/null 2>&1; then
  $sudo apt-get update -qq
  DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y -qq mariadb-server >/dev/null
fi
if ! $sudo mariadb -e "SELECT 1" >/dev/null 2>&1; then
  $sudo service mariadb start
fi
$sudo mariadb -e "
  CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos';
  CREATE USER IF NOT EXISTS 'pos'@'127.0.0.1' IDENTIFIED BY 'pos';
  GRANT ALL ON pos_test.* TO 'pos'@'localhost', 'pos'@'127.0.0.1';
  GRANT ALL ON pos_example.* TO 'pos'@'localhost', 'pos'@'127.0.0.1';"
dotnet build example/Example.vbproj
dotnet test tests/POSConvertDataFromMPOS.Tests.vbproj
