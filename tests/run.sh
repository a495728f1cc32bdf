#!/usr/bin/env bash
# Installs and starts what the tests need (Mono, Xvfb, MariaDB with the schema, Unihan data), then
# builds everything and runs the tests. Run as root from anywhere in the checkout.
set -euo pipefail
cd "$(dirname "$0")/.."

packages="mono-complete xvfb mariadb-server unicode-data"
if ! dpkg -s $packages >/dev/null 2>&1; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages >/dev/null
fi

mariadb -e "SELECT 1" >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb < src/tcma.sql
mariadb -e "CREATE USER IF NOT EXISTS 'tcma'@'localhost' IDENTIFIED BY 'tcma'; GRANT ALL ON tcma.* TO 'tcma'@'localhost';"

if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:99
    # A lock or socket left by a server that is gone (or not yet reaped) would stop a new one: start
    # afresh unless it lives.
    if ! ps -o stat= -p $(cat /tmp/.X99-lock 2>/dev/null || echo 0) 2>/dev/null | grep -qv Z; then
        rm -f /tmp/.X99-lock /tmp/.X11-unix/X99
        Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
        for i in $(seq 20); do [ -S /tmp/.X11-unix/X99 ] && break; sleep 0.5; done
    fi
fi

dotnet build DLLItemManagement.sln
dotnet test tests/Tests.vbproj --no-build
