#!/usr/bin/env bash
# Sets up the stand-ins of stubs/, runs the command it is given, and ends them:
# - the serial device: socat links two pseudo-terminals, and ptyshim.c (LD_PRELOAD) lets Mono's
#   SerialPort set their modem lines;
# - the hotel's PMS: pms/PmsStandIn.vb on the far end, answering from pms/guests.txt.
# The command gets IPBridge's end of the line in IPBRIDGE_COMPORT; the PMS prints to pms.log in
# the run folder, STANDINS_DIR.
# Usage: bash stubs/standins.sh COMMAND [ARGS...]
set -eu
here=$(cd "$(dirname "$0")" && pwd)
run=$(mktemp -d /tmp/ipbridge-standins.XXXXXX)
pids=()
finish() {
    for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done
    wait 2>/dev/null || true
    rm -rf "$run"
}
trap finish EXIT

gcc -shared -fPIC -O2 -o "$run/ptyshim.so" "$here/ptyshim.c" -ldl
dotnet build "$here/pms/PmsStandIn.vbproj" -c Release -o "$run/pms" -nologo -v q >"$run/pms-build.log" 2>&1 || { cat "$run/pms-build.log"; exit 1; }

socat "pty,raw,echo=0,link=$run/com-ipbridge" "pty,raw,echo=0,link=$run/com-pms" &
pids+=($!)
for _ in $(seq 50); do [ -e "$run/com-ipbridge" ] && [ -e "$run/com-pms" ] && break; sleep 0.1; done

export LD_PRELOAD="$run/ptyshim.so"
mono "$run/pms/PmsStandIn.exe" "$run/com-pms" "$here/pms/guests.txt" >"$run/pms.log" 2>&1 &
pids+=($!)
for _ in $(seq 100); do grep -q "PMS stand-in on" "$run/pms.log" && break; sleep 0.1; done
grep -q "PMS stand-in on" "$run/pms.log" || { cat "$run/pms.log"; exit 1; }

export IPBRIDGE_COMPORT="$run/com-ipbridge" STANDINS_DIR="$run"
set +e
"$@"
rc=$?
exit $rc
