#!/usr/bin/env bash
# Starts the updater against the receiver stand-in on a socat pair of pseudo-terminals, the
# updater with the modem-line stand-in preloaded; both share one registry. The arguments go to
# the stand-in, e.g. --plans 105,102,103,104 or --blank-cpu. Xvfb is used where there is no display.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/build.sh
line=$(mktemp -d)
socat_pid=
unit_pid=
trap 'kill $socat_pid $unit_pid 2>/dev/null; rm -rf "$line"' EXIT
export MONO_REGISTRY_PATH=$line/registry
socat pty,raw,echo=0,link="$line/unit" pty,raw,echo=0,link="$line/com" &
socat_pid=$!
while [ ! -e "$line/unit" ] || [ ! -e "$line/com" ]; do sleep 0.1; done
LD_PRELOAD="$PWD/stubs/bin/modemlines.so" mono stubs/Receiver/bin/Debug/net48/Receiver.exe --line "$line/unit" --port "$line/com" "$@" &
unit_pid=$!
xvfb=
[ -n "${DISPLAY:-}" ] || xvfb="xvfb-run -a"
LD_PRELOAD="$PWD/stubs/bin/modemlines.so" $xvfb mono src/bin/Debug/net48/JalmeRia.exe
