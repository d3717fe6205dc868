#!/usr/bin/env bash
# Builds and starts the streamer against the stand-in controller (stubs/controller): socat joins
# the program's port /dev/ttyUSB0 to the controller's end. Without a display it starts Xvfb on :99.
# The stand-ins stop when the program ends.
set -e
cd "$(dirname "$0")"
dotnet build -v q -nologo src >/dev/null
dotnet build -v q -nologo stubs/controller >/dev/null
pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
socat pty,raw,echo=0,link=/dev/ttyUSB0 pty,raw,echo=0,link=/tmp/hotwire-controller & pids+=($!)
sleep 1
mono stubs/controller/bin/Debug/net48/StandInController.exe /tmp/hotwire-controller & pids+=($!)
if [ -z "$DISPLAY" ]; then
  Xvfb :99 -screen 0 1280x800x24 & pids+=($!)
  export DISPLAY=:99
fi
LANG=fr_FR.UTF-8 mono src/bin/Debug/net48/HotWireGcodeStreamer.exe
