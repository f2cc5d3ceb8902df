#!/usr/bin/env bash
# Installs what QualaVik needs (Debian's Mono, Xvfb and MariaDB; NuGet packages through the
# build), builds it, starts MariaDB and loads db/qualavik.sql. Then:
#   test   runs the tests (the default);
#   start  starts the Slack stand-in of stubs/ and the program.
# Without a DISPLAY, both run on a virtual screen, Xvfb :99.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! dpkg -s mono-complete libgdiplus xvfb mariadb-server >/dev/null 2>&1; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete libgdiplus xvfb mariadb-server >/dev/null
fi
service mariadb start >/dev/null
mariadb < db/qualavik.sql
dotnet build tests/Tests.vbproj -nologo -v q
if [ -z "${DISPLAY:-}" ]; then
    Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
    export DISPLAY=:99
    sleep 2
fi
case "${1:-test}" in
test)
    mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
        tests/bin/Debug/net48/Tests.dll | tee /tmp/qualavik-tests.log
    awk '/Total:/ { gsub(",", ""); print $3 - $5 - $7 - $9 " passed, " $5 + $7 " failed" }' /tmp/qualavik-tests.log ;;
start)
    mono stubs/SlackStandIn/bin/Debug/net48/SlackStandIn.exe http://127.0.0.1:8099/api/ slack-recibido &
    trap 'kill $!' EXIT
    mono src/bin/Debug/net48/QualaVik.exe ;;
esac
