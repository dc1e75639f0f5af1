#!/bin/bash
# Starts MariaDB when it is not running, and creates database dbo from src/Schema.sql when it is missing.
set -e
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
    service mariadb start >/dev/null 2>&1 || (mysqld_safe >/dev/null 2>&1 &)
    for i in $(seq 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
if [ -z "$(mariadb -N -e "SHOW DATABASES LIKE 'dbo'")" ]; then
    mariadb < "$(dirname "$0")/src/Schema.sql"
fi
