#!/usr/bin/env bash
# Stand-in server: configures MariaDB like the office's SQL Server (names case-blind), starts it,
# makes user sa with the settings' password, and creates and loads SolmeLin_Site and Parewa_sms.
# Safe to run twice: it keeps what the tables hold.
set -euo pipefail
cd "$(dirname "$0")/.."
PW=$(sed -n '/name="Password"/{n;s:.*<value>\(.*\)</value>.*:\1:p}' src/App.config)
printf '[mysqld]\nlower_case_table_names=1\ncharacter-set-server=utf8mb4\ncollation-server=utf8mb4_general_ci\nbind-address=127.0.0.1\n' \
  > /etc/mysql/mariadb.conf.d/99-evderio.cnf
# A server started before this configuration (by the package's install, say) is started again.
if mariadb-admin ping --silent >/dev/null 2>&1 && [ "$(mariadb -N -e 'SELECT @@lower_case_table_names')" != 1 ]; then
  mariadb-admin shutdown
fi
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe >/dev/null 2>&1 &)
  for _ in $(seq 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb <<SQL
CREATE DATABASE IF NOT EXISTS SolmeLin_Site CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS Parewa_sms CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'sa'@'localhost' IDENTIFIED BY '$PW';
CREATE USER IF NOT EXISTS 'sa'@'127.0.0.1' IDENTIFIED BY '$PW';
GRANT ALL ON *.* TO 'sa'@'localhost';
GRANT ALL ON *.* TO 'sa'@'127.0.0.1';
SQL
mariadb SolmeLin_Site < src/SolmeLin_Site.sql
mariadb Parewa_sms < stubs/Parewa_sms.sql
