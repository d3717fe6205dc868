#!/usr/bin/env bash
# Builds the program and its tests, and runs the tests under the program's culture. Without a
# display it starts Xvfb on :98 for them.
set -eo pipefail
cd "$(dirname "$0")"
dotnet build -v q -nologo tests
if [ -z "$DISPLAY" ]; then
  Xvfb :98 -screen 0 1280x800x24 & xvfb=$!
  trap 'kill $xvfb 2>/dev/null || true' EXIT
  export DISPLAY=:98
  # Waits for the display to take connections, up to 10 s.
  for i in $(seq 50); do [ -e /tmp/.X11-unix/X98 ] && break; sleep 0.2; done
fi
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
LANG=fr_FR.UTF-8 mono "$runner" tests/bin/Debug/net48/HotWireGcodeStreamer.Tests.dll -parallel none | tee /tmp/hotwire-tests.log || status=$?
# The runner's summary as a plain "N passed, N failed" line.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' /tmp/hotwire-tests.log |
  awk '{ print $1 - $2 - $3 - $4 " passed, " $2 + $3 " failed, " $4 " skipped" }'
exit "${status:-0}"
