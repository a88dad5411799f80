#!/usr/bin/env bash
# Builds the program and the stand-ins, then runs all tests under Mono on a virtual display, with
# the modem-line stand-in preloaded and a registry of their own.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/build.sh
export LD_PRELOAD="$PWD/stubs/bin/modemlines.so"
export RECEIVER_EXE="$PWD/stubs/Receiver/bin/Debug/net48/Receiver.exe"
MONO_REGISTRY_PATH=$(mktemp -d)
export MONO_REGISTRY_PATH
trap 'rm -rf "$MONO_REGISTRY_PATH"' EXIT
xvfb-run -a dotnet test tests/JalmeRia.Tests "$@"
