#!/usr/bin/env bash
# Builds both programs, the stand-ins and the tests, then runs the tests under Xvfb.
# Ends with a line "N passed, N failed" and a non-zero exit when anything fails.
set -e
# The tests call the programs' own routines too, with the same Windows-like paths as start.sh.
export MONO_IOMAP=all
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/tests/Tests.vbproj" -c Release -nologo -v q -clp:ErrorsOnly
packages=${NUGET_PACKAGES:-$HOME/.nuget/packages}
result=$(mktemp)
set +e
# A window that no test answers would keep the run waiting: half an hour at most.
timeout -k 10 1800 xvfb-run -a -s "-screen 0 1024x768x24 -noreset" mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  "$root/tests/bin/Release/net48/Tests.dll" -noshadow -xml "$result"
code=$?
set -e
# A program a failed test left open goes too.
pkill -KILL -f "$root/00[12]_" || true
python3 - "$result" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find('assembly').attrib
    print(f"{int(a['passed'])} passed, {int(a['failed']) + int(a.get('errors', 0))} failed")
except Exception:
    print("0 passed, 1 failed")
PY
rm -f "$result"
exit $code
