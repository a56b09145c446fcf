#!/usr/bin/env bash
# ./build.sh        builds the whole solution
# ./build.sh test   builds it and runs every test project under Mono (windows under Xvfb)
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build DALLEDEX.sln -nologo -v q -clp:NoSummary
[ "${1:-}" = test ] || exit 0
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
xvfb=()
# One X server for both test assemblies: a second xvfb-run -a can take the display number of the first one while that
# server is still going away, and lose its socket to the old server's clean-up.
if [ -z "${DISPLAY:-}" ]; then xvfb=(xvfb-run -a -e /dev/stderr -s "-screen 0 1280x1024x24"); fi
status=0
"${xvfb[@]}" bash -c 'for t in "${@:2}"; do mono "$1" "$t" -parallel none -noshadow -xml "$t.xml" || s=1; done; exit ${s:-0}' \
  - "$runner" tests/VBTests/bin/Debug/VBTests.dll tests/CSTests/bin/Debug/CSTests.dll || status=1
python3 - tests/*/bin/Debug/*Tests.dll.xml <<'PY'
import sys, xml.etree.ElementTree as ET
p = f = s = 0
for x in sys.argv[1:]:
    root = ET.parse(x).getroot()
    for a in root.iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0)); s += int(a.get('skipped', 0))
    for t in root.iter('test'):
        if t.get('result') == 'Fail':
            print('FAILED', t.get('name'), '--', (t.findtext('failure/message') or '').strip()[:400])
print(f'{p} passed, {f} failed, {s} skipped')
PY
exit $status
