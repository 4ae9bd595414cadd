#!/usr/bin/env bash
# Starts the stand-in broker server (stubs/server, on 127.0.0.1) and ProTrader, which logs in to it.
# The program runs on the current X display, or under Xvfb when there is none. Arguments go to
# ProTrader (for example --user NAME --password PASSWORD to log in without the dialog). Closing the
# program's main window logs off and stops the server. Builds the two first if ./build.sh has not.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all LANG=C.UTF-8
server=stubs/server/bin/Debug/StandInServer.exe
program=ProTrader/src/bin/Debug/ProTrader.exe
if [ ! -e "$server" ] || [ ! -e "$program" ]; then
  cc -shared -fPIC -o stubs/native/libkernel32.so stubs/native/kernel32.c
  cc -shared -fPIC -o stubs/native/libwininet.so stubs/native/wininet.c
  flock /tmp/protrader-build.lock dotnet build ProTrader.sln -nologo -v q -clp:ErrorsOnly
fi
log=$(mktemp)
mono "$server" >"$log" 2>&1 &
server_pid=$!
trap 'kill $server_pid 2>/dev/null || true; rm -f "$log"' EXIT
for _ in $(seq 100); do
  grep -q '^Ready' "$log" && break
  kill -0 $server_pid 2>/dev/null || { cat "$log"; exit 1; }
  sleep 0.2
done
if [ -n "${DISPLAY:-}" ]; then
  mono "$program" "$@"
else
  xvfb-run -a mono "$program" "$@"
fi
