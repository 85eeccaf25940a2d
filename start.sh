#!/bin/bash
# Starts MiniCAD under Mono (on Xvfb when no display is set) with the stand-ins from stubs/.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build 002_MiniCAD/src/App.vbproj -nologo -v q
exe=002_MiniCAD/src/bin/Debug/net48/MiniCAD.exe
if [ -z "${DISPLAY:-}" ]; then
  exec xvfb-run -a -s "-screen 0 1400x900x24" mono "$exe"
fi
exec mono "$exe"
