#!/bin/bash
# Starts MiniCAD under Mono (on Xvfb when no display is set) with the stand-ins from stubs/.
# Arguments go to the program (/ASOFFERTE turns on the offers database mode).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build MiniCAD.slnx -nologo -v q
(cd stubs/ODA && npm ci --no-audit --no-fund --silent)
# The program looks for <ProgramFiles>\ODA\...\ODAFileConverter.exe: stubs/ODA/out/ holds the stand-in.
export ProgramW6432="$PWD/stubs"

# Update server (files of stubs/updates/site) and OpenAI images API on this machine.
mkdir -p stubs/updates/site
mono stubs/updates/bin/Debug/net48/UpdateServer.exe 18731 stubs/updates/site & pids=$!
mono stubs/openai/bin/Debug/net48/ImagesServer.exe 18732 & pids="$pids $!"
# SQL Server on 127.0.0.1,14330: databases in stubs/sqlserver/data, created from 002_MiniCAD/src/Database.
mono stubs/sqlserver/bin/Debug/net48/SqlServerStandIn.exe 14330 stubs/sqlserver/data 002_MiniCAD/src/Database & pids="$pids $!"
# Offers web API on 127.0.0.1:18733, on the AS Offerte database of the SQL Server stand-in; it takes
# the X-Api-Key given here (OFFERS_API_KEY), which the licence in use must carry as its ApiKey.
mono stubs/offersapi/bin/Debug/net48/OffersApiServer.exe 18733 "${OFFERS_API_KEY:-minicad-offers}" \
  "Server=127.0.0.1,14330;Database=AsOfferte;User Id=minicad;Password=minicad" & pids="$pids $!"
trap 'kill $pids 2>/dev/null' EXIT
# Point the program's settings at them unless the user file already names other addresses.
python3 - <<'PY'
import os, xml.etree.ElementTree as ET
folder = os.path.join(os.environ.get("XDG_CONFIG_HOME") or os.path.expanduser("~/.config"), "MiniCAD")
path = os.path.join(folder, "appsettings.xml")
os.makedirs(folder, exist_ok=True)
tree = ET.parse(path) if os.path.exists(path) else ET.ElementTree(ET.Element("MiniCADUserSettings"))
root = tree.getroot()
for section, url in (("Updates", "http://127.0.0.1:18731/update/"), ("OpenAI", "http://127.0.0.1:18732/v1")):
    el = root.find(section) if root.find(section) is not None else ET.SubElement(root, section)
    if el.find("BaseUrl") is None:
        ET.SubElement(el, "BaseUrl").text = url
tree.write(path, encoding="utf-8", xml_declaration=True)
PY

exe=002_MiniCAD/src/bin/Debug/net48/MiniCAD.exe
if [ -z "${DISPLAY:-}" ]; then
  xvfb-run -a -s "-screen 0 1400x900x24" mono "$exe" "$@"
else
  mono "$exe" "$@"
fi
