#!/bin/bash
# Starts Cytenor Data Sender here with its stand-ins: the MariaDB stand-in of the Oracle database,
# the web service stand-in that serves the inbox folder, and a pickup folder for its mail.
# Usage: 001_wabosender/start.sh [inbox-folder]   (default /tmp/esfa-inbox; env WS_PORT, default 8738)
set -e
here=$(cd "$(dirname "$0")" && pwd)
inbox=${1:-/tmp/esfa-inbox}
"$here/../stubs/mariadb/start.sh" >/dev/null
"$here/../stubs/ws_esfa_mobile/start.sh" "${WS_PORT:-8738}" "$inbox"
mkdir -p /tmp/esfa-mail
dotnet build "$here/src/wabosender.vbproj" -nologo -v q
export MONO_IOMAP=all
cd "$here/src/bin/Debug/net48"
if [ -n "$DISPLAY" ]; then exec mono wabosender.exe; fi
exec xvfb-run -a mono wabosender.exe
