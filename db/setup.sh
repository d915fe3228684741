#!/usr/bin/env bash
# Creates the tcma database and its user tcma on this machine's MariaDB, then loads schema.sql
# and the sample data. Run as root; it starts again from an empty database each time.
set -euo pipefail
cd "$(dirname "$0")"
mariadb -u root <<'SQL'
DROP DATABASE IF EXISTS tcma;
CREATE DATABASE tcma CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'tcma'@'localhost' IDENTIFIED BY 'tcma';
GRANT ALL ON tcma.* TO 'tcma'@'localhost';
SQL
mariadb -u root tcma < schema.sql
mariadb -u root tcma < sample.sql
