#!/bin/bash
# Installs what the build, the tests and the example need (Mono, MariaDB), starts MariaDB and
# makes the remote service table that UTS_Core's UtsDb settings point at. Run as root.
set -e
cd "$(dirname "$0")"
missing=""
for package in mono-complete mariadb-server; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
service mariadb status >/dev/null || service mariadb start >/dev/null
mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS uts_manage;
CREATE USER IF NOT EXISTS 'uts'@'localhost' IDENTIFIED BY 'uts';
CREATE USER IF NOT EXISTS 'uts'@'127.0.0.1' IDENTIFIED BY 'uts';
GRANT ALL ON uts_manage.* TO 'uts'@'localhost';
GRANT ALL ON uts_manage.* TO 'uts'@'127.0.0.1';
SQL
mariadb uts_manage < src/DataServiceList.sql
