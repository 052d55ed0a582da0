#!/bin/sh
# Starts the program against the unit's stand-in (UnitStandIn.vb) on /dev/ttyACM0, with
# modemlines.so preloaded, and stops the stand-in when the program ends. Run it as root (the link
# is made in /dev). The stand-in writes what it received to stubs/bin/received.hex.
cd "$(dirname "$0")/.." || exit 1
dotnet build stubs >/dev/null && dotnet build src >/dev/null || exit 1
rm -f /dev/ttyACM0
mono stubs/bin/Debug/net48/UnitStandIn.exe /dev/ttyACM0 stubs/bin/received.hex &
unit=$!
until [ -e /dev/ttyACM0 ]; do sleep 0.2; done
LD_PRELOAD=$PWD/stubs/bin/Debug/net48/modemlines.so mono src/bin/Debug/net48/FirmwareDownload.exe
kill $unit
rm -f /dev/ttyACM0
