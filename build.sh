#!/usr/bin/env bash
# Installs what is missing (Debian packages, as root), builds the solution and runs every test
# assembly under Mono with xunit.runner.console, each for at most 20 minutes. Prints
# "N passed, N failed" and fails on a failure.
set -euo pipefail
cd "$(dirname "$0")"
need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb)
command -v xauth >/dev/null || need+=(xauth)
[ -e /usr/lib/libgdiplus.so ] || [ -e /usr/lib/libgdiplus.so.0 ] || ls /usr/lib/*/libgdiplus.so* >/dev/null 2>&1 || need+=(libgdiplus)
command -v cc >/dev/null || need+=(gcc)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
cc -shared -fPIC -o stubs/native/libkernel32.so stubs/native/kernel32.c
cc -shared -fPIC -o stubs/native/libwininet.so stubs/native/wininet.c
flock /tmp/protrader-build.lock dotnet build ProTrader.sln -nologo -v q -clp:ErrorsOnly
export MONO_IOMAP=all LANG=C.UTF-8
# The runner is copied beside each test assembly and runs it in the process's own domain:
# unloading a test domain while timers run can hang Mono.
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472
passed=0; failed=0; status=0
for dll in $(ls */tests/bin/Debug/*Tests.dll 2>/dev/null); do
  cp -n "$runner"/* "$(dirname "$dll")/"
  out=$(timeout -k 10 1200 xvfb-run -a mono "$(dirname "$dll")/xunit.console.exe" "$dll" -noappdomain -parallel none 2>&1) || status=1
  echo "$out" | grep -E "\[FAIL\]|Total:" || true
  line=$(echo "$out" | grep -E "Total: [0-9]+" | tail -1)
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  [ -n "$line" ] || { t=0; f=1; s=0; }
  passed=$((passed + t - f - s)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$status" -eq 0 ]
