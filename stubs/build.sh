#!/usr/bin/env bash
# Builds the program, the receiver stand-in (stubs/Receiver) and the modem-line stand-in
# (stubs/modemlines.c, into stubs/bin/modemlines.so).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build src -v q -nologo
dotnet build stubs/Receiver -v q -nologo
mkdir -p stubs/bin
gcc -shared -fPIC -O2 -Wall -o stubs/bin/modemlines.so stubs/modemlines.c -ldl
