#!/usr/bin/env bash
# Builds the program and runs all its tests under Mono, on a virtual display.
set -euo pipefail
cd "$(dirname "$0")/.."
xvfb-run -a dotnet test tests/JalmeRia.Tests "$@"
