#!/bin/bash
# Builds every part (library, program, stand-ins, tests) and runs the tests under Mono on Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all

dotnet build MiniCAD.slnx -nologo -v q
(cd stubs/ODA && npm ci --no-audit --no-fund --silent)
export ProgramW6432="$PWD/stubs"

# A private CUPS server (its folder, its socket) with one raw queue "minicad" whose backend writes
# each job to $MINICAD_PRINT_JOBS, for the print test; the program finds it through CUPS_SERVER.
cups="$(mktemp -d)"
mkdir -p "$cups/bin/backend" "$cups/jobs" "$cups/spool" "$cups/tmp" "$cups/cache" "$cups/state"
for f in /usr/lib/cups/*; do [ "${f##*/}" = backend ] || ln -s "$f" "$cups/bin/"; done
printf '%s\n' '#!/bin/sh' '[ $# -eq 0 ] && exit 0' 'cat ${6:+"$6"} > "${DEVICE_URI#tofile:}/job-$1.ps"' > "$cups/bin/backend/tofile"
chmod 700 "$cups/bin/backend/tofile"
printf '%s\n' "ServerRoot $cups" "ServerBin $cups/bin" "RequestRoot $cups/spool" "TempDir $cups/tmp" "CacheDir $cups/cache" "StateDir $cups/state" "ErrorLog $cups/log" "Sandboxing Relaxed" > "$cups/cups-files.conf"
printf '%s\n' "Listen $cups/cups.sock" "WebInterface No" "Browsing No" "<Policy default>" "<Limit All>" "</Limit>" "</Policy>" > "$cups/cupsd.conf"
/usr/sbin/cupsd -f -c "$cups/cupsd.conf" -s "$cups/cups-files.conf" & cupsd=$!
trap 'kill $cupsd 2>/dev/null; wait $cupsd; rm -rf "$cups"' EXIT
export CUPS_SERVER="$cups/cups.sock" MINICAD_PRINT_JOBS="$cups/jobs"
for i in $(seq 50); do [ -S "$CUPS_SERVER" ] && break; sleep 0.1; done
lpadmin -p minicad -E -v "tofile:$MINICAD_PRINT_JOBS"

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
