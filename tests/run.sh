#!/bin/bash
# Builds every part (library, program, stand-ins, tests) and runs the tests under Mono on Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all

dotnet build MiniCAD.slnx -nologo -v q
(cd stubs/ODA && npm ci --no-audit --no-fund --silent)
export ProgramW6432="$PWD/stubs"

runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results="$(mktemp -d)/results.xml"
status=0
xvfb-run -a mono "$runner" tests/MiniCAD.Tests/bin/Debug/net48/MiniCAD.Tests.dll -noshadow -xml "$results" || status=$?
python3 - "$results" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {int(a.get('skipped'))} skipped")
PY
exit $status
