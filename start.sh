#!/usr/bin/env bash
# Starts IPBridge against the stand-ins of stubs/: builds it into out/ where it is not built yet,
# points ComPort in out/IPBridge.exe.config at its end of the serial line, and runs it under Mono,
# on the display in DISPLAY or under xvfb-run where there is none. The other settings are edited
# in out/IPBridge.exe.config.
set -eu
cd "$(dirname "$0")"
if [ -z "${IPBRIDGE_COMPORT:-}" ]; then
    [ -f out/IPBridge.exe ] || dotnet build src/IPBridge.vbproj -c Release -o out -nologo
    exec bash stubs/standins.sh bash "$0"
fi
sed -i "/name=\"ComPort\"/,/<\/value>/s#<value>.*</value>#<value>$IPBRIDGE_COMPORT</value>#" out/IPBridge.exe.config
export MONO_IOMAP=all
if [ -n "${DISPLAY:-}" ]; then
    mono out/IPBridge.exe
else
    xvfb-run -a mono out/IPBridge.exe
fi
