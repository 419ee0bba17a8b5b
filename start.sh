#!/bin/bash
# Builds and starts AOVPN Client under Mono with its stand-ins from stubs/: the request service on
# 127.0.0.1:48080 with a copy of stubs/sample-data, rasdial.exe on PATH, libkernel32.so and the run's
# AOVPNClient.exe.config beside the exe, and Xvfb (:99) with trayer when no display is set. A second
# start uses the display and request service already there; they stay running (their pids go to
# $run/stand-ins.pid) for the next start.
set -e
cd "$(dirname "$0")"
root=$PWD
./deps.sh
dotnet build src -v q -nologo >/dev/null
dotnet build stubs/RequestService -v q -nologo >/dev/null
bin=$root/src/bin/Debug/net48
gcc -shared -fPIC -o "$bin/libkernel32.so" stubs/kernel32.c
cp stubs/AOVPNClient.exe.config "$bin/"
# A second copy finds a running one by this name (killProcess), so a file in use is left in place.
cmp -s /usr/bin/mono-sgen "$bin/AOVPNClient" || { rm -f "$bin/AOVPNClient"; cp /usr/bin/mono-sgen "$bin/AOVPNClient"; }

run=${AOVPN_RUN:-/tmp/aovpn-run}
mkdir -p "$run/events"
if [ ! -d "$run/data" ]; then
  cp -r stubs/sample-data "$run/data"
  sed -i "s/\"Upn\":\"USER\"/\"Upn\":\"$(id -un)\"/" "$run/data/messages.json"
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/48080) 2>/dev/null; then
  mono stubs/RequestService/bin/Debug/net48/RequestService.exe 48080 "$run/data" > "$run/requestservice.log" 2>&1 &
  echo $! >> "$run/stand-ins.pid"
fi
if [ -z "$DISPLAY" ]; then
  export DISPLAY=:99
  if [ ! -e /tmp/.X11-unix/X99 ]; then
    Xvfb :99 -screen 0 1280x800x24 >/dev/null 2>&1 & echo $! >> "$run/stand-ins.pid"
    sleep 1
    trayer --edge bottom --align right --widthtype request --height 24 >/dev/null 2>&1 & echo $! >> "$run/stand-ins.pid"
  fi
fi
echo "Events: $run/events/Application, rasdial log: ${RASDIAL_LOG:-/tmp/rasdial.log}, display $DISPLAY"
cd "$bin"
PATH="$root/stubs:$PATH" MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$run/events" ./AOVPNClient AOVPNClient.exe
