#!/usr/bin/env bash
# Starts the MariaDB server that stands in for the product's SQL Server: installs it when
# missing, creates the database evlavel and its user, and loads sql/schema.sql.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mariadbd >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start
mariadb -e "CREATE DATABASE IF NOT EXISTS evlavel;
  CREATE USER IF NOT EXISTS 'evlavel'@'%' IDENTIFIED BY 'evlavel';
  GRANT ALL ON evlavel.* TO 'evlavel'@'%';"
mariadb evlavel < sql/schema.sql
