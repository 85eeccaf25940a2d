#!/bin/bash
# Starts MiniCAD under Mono (on Xvfb when no display is set) with the stand-ins from stubs/.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build MiniCAD.slnx -nologo -v q
(cd stubs/ODA && npm ci --no-audit --no-fund --silent)
# The program looks for <ProgramFiles>\ODA\...\ODAFileConverter.exe: stubs/ODA/out/ holds the stand-in.
export ProgramW6432="$PWD/stubs"
exe=002_MiniCAD/src/bin/Debug/net48/MiniCAD.exe
if [ -z "${DISPLAY:-}" ]; then
  exec xvfb-run -a -s "-screen 0 1400x900x24" mono "$exe"
fi
exec mono "$exe"
