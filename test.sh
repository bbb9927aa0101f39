#!/usr/bin/env bash
# Builds the solution and runs every test. First it starts what the tests need and is not running:
# Xvfb for SetupPreCheck's message boxes, MariaDB with the user and database of V4NET's tests.
set -euo pipefail
cd "$(dirname "$0")"
export DISPLAY="${DISPLAY:-:99}"
if ! xdotool getdisplaygeometry >/dev/null 2>&1; then
	Xvfb "$DISPLAY" -screen 0 1024x768x24 >/dev/null 2>&1 &
	sleep 2
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb -u root -e "CREATE DATABASE IF NOT EXISTS v4net; CREATE USER IF NOT EXISTS 'v4net'@'127.0.0.1' IDENTIFIED BY 'v4net'; GRANT ALL ON v4net.* TO 'v4net'@'127.0.0.1'"
dotnet test Solution.slnx
