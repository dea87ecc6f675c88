#!/usr/bin/env bash
# Starts MariaDB and PostgreSQL on loopback with the user and database that the tests and a try use:
# user qd, password qd, database qd_test on both (MariaDB 127.0.0.1:3306, PostgreSQL 127.0.0.1:5432).
set -eu
mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld 2>/dev/null || true
if ! mysqladmin ping --silent 2>/dev/null; then
  (mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &)
  for i in $(seq 1 60); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
fi
mysql -uroot <<'SQL'
CREATE USER IF NOT EXISTS 'qd'@'localhost' IDENTIFIED BY 'qd';
CREATE USER IF NOT EXISTS 'qd'@'127.0.0.1' IDENTIFIED BY 'qd';
GRANT ALL PRIVILEGES ON *.* TO 'qd'@'localhost' WITH GRANT OPTION;
GRANT ALL PRIVILEGES ON *.* TO 'qd'@'127.0.0.1' WITH GRANT OPTION;
CREATE DATABASE IF NOT EXISTS qd_test;
FLUSH PRIVILEGES;
SQL
cluster=$(pg_lsclusters -h | awk 'NR==1{print $1" "$2}')
[ -n "$cluster" ] || { pg_createcluster 15 main >/dev/null; cluster="15 main"; }
pg_ctlcluster $cluster start 2>/dev/null || true
for i in $(seq 1 60); do su postgres -c "psql -qtAc 'select 1'" >/dev/null 2>&1 && break; sleep 1; done
su postgres -c "psql -qtAc \"DO \\\$\\\$BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname='qd') THEN CREATE ROLE qd LOGIN SUPERUSER PASSWORD 'qd'; END IF; END\\\$\\\$;\""
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_database WHERE datname='qd_test'\"" | grep -q 1 || su postgres -c "createdb -O qd qd_test"
