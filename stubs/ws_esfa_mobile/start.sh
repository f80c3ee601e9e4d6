#!/bin/bash
# Stand-in for the real ws_esfa_mobile3_8 web service: builds it if needed and starts it in the background.
# Usage: start.sh <port> <inbox-dir>   (pid goes to /tmp/ws_esfa_mobile_<port>.pid)
set -e
[ $# -eq 2 ] || { echo "usage: $0 <port> <inbox-dir>" >&2; exit 2; }
port=$1; inbox=$2
dir=$(cd "$(dirname "$0")" && pwd)
exe=$dir/bin/Release/net48/ws_esfa_mobile.exe
if [ ! -f "$exe" ] || [ -n "$(find "$dir" -maxdepth 1 \( -name '*.vb' -o -name '*.vbproj' \) -newer "$exe")" ]; then
  dotnet build "$dir/ws_esfa_mobile.vbproj" -c Release -nologo -v q >/dev/null
fi
url=http://localhost:$port/ws_esfa_mobile3_8.asmx
pidfile=/tmp/ws_esfa_mobile_$port.pid
nohup mono "$exe" "$url/" "$inbox" >/tmp/ws_esfa_mobile_$port.log 2>&1 &
echo $! >"$pidfile"
for _ in $(seq 1 60); do
  if curl -s -o /dev/null -H 'Content-Type: text/xml; charset=utf-8' -H 'SOAPAction: "http://tempuri.org/get_inbox_path"' \
      --data '<soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body><get_inbox_path xmlns="http://tempuri.org/"/></soap:Body></soap:Envelope>' "$url"; then
    echo "ws_esfa_mobile stand-in on $url (pid $(cat "$pidfile"), $pidfile)"
    exit 0
  fi
  kill -0 "$(cat "$pidfile")" 2>/dev/null || { cat /tmp/ws_esfa_mobile_$port.log >&2; exit 1; }
  sleep 0.5
done
echo "ws_esfa_mobile stand-in did not answer on $url" >&2; exit 1
