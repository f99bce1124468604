#!/bin/bash
# The README's test command: installs Mono and MariaDB from Debian's packages where missing, starts
# MariaDB, creates the rdScheduler database, its user and the Tasks table, then builds and runs the
# tests.
set -e
cd "$(dirname "$0")/.."
if ! command -v mono >/dev/null || ! command -v mariadb >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete mariadb-server
fi
mariadb -e "SELECT 1" >/dev/null 2>&1 || service mariadb start
mariadb -e "CREATE DATABASE IF NOT EXISTS rdScheduler;
    CREATE USER IF NOT EXISTS 'rdscheduler'@'localhost' IDENTIFIED BY 'rdscheduler';
    GRANT ALL ON rdScheduler.* TO 'rdscheduler'@'localhost';"
mariadb rdScheduler < src/Tasks.MySql.sql
dotnet test tests
