#!/bin/bash
# Installs what is missing, builds the program, its stand-ins and the tests, and runs all tests under
# Mono in Xvfb with a HOME (AppData, certificate stores) of their own.
set -e
cd "$(dirname "$0")"
./deps.sh
dotnet build tests -v q -nologo
bin=$PWD/tests/bin/Debug/net48
gcc -shared -fPIC -o "$bin/libkernel32.so" stubs/kernel32.c
cp stubs/AOVPNClient.exe.config "$bin/"
cp stubs/AOVPNClient.exe.config "$bin/Tests.dll.config"   # no test reaches an address the code names
rm -f "$bin/AOVPNClient"; cp /usr/bin/mono-sgen "$bin/AOVPNClient"   # the program started as its own process (jobs 17, 19)
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
tmp=$(mktemp -d)
mkdir -p "$tmp/home"
export HOME=$tmp/home MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$tmp/events RASDIAL_LOG=$tmp/rasdial.log PATH=$PWD/stubs:$PATH
set +e
xvfb-run -a -s "-screen 0 1280x800x24" mono "$runner" "$bin/Tests.dll" -noshadow "$@" | tee "$tmp/out.txt"
status=${PIPESTATUS[0]}
tr -d , < "$tmp/out.txt" | awk '/Total:/ { print $3-$5-$7-$9 " passed, " $5+$7 " failed, " $9 " skipped" }'
exit $status
