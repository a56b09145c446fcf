#!/usr/bin/env bash
# ./build.sh        builds the whole solution
# ./build.sh test   builds it and runs every test project under Mono (windows under Xvfb)
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build DALLEDEX.sln -nologo -v q -clp:NoSummary
[ "${1:-}" = test ] || exit 0
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
# One X server of its own for both test assemblies. One server: a second xvfb-run -a can take the display number of
# the first one while that server is still going away, and lose its socket to the old server's clean-up. -noreset: Mono
# opens the display, closes it and opens it again, and Xvfb resets when its last client leaves; under load the second
# open landed in the reset and failed, and with it every window test of that assembly.
# no-gdb-backtrace: a native crash of the runtime ends the runner at once (its crash handler's fork for gdb could hang
# on the heap lock the crash left taken), so the summary names the assembly that wrote no results.
export MONO_DEBUG=no-gdb-backtrace
status=0
rm -f tests/*/bin/Debug/*Tests.dll.xml tests/*/bin/Debug/*Tests.dll.log
xvfb-run -a -e /dev/stderr -s "-screen 0 1280x1024x24 -noreset" bash -c 'for t in "${@:2}"; do mono "$1" "$t" -parallel none -noshadow -xml "$t.xml" 2>&1 | tee "$t.log"; [ "${PIPESTATUS[0]}" = 0 ] || s=1; done; exit ${s:-0}' \
  - "$runner" tests/VBTests/bin/Debug/VBTests.dll tests/CSTests/bin/Debug/CSTests.dll || status=1
python3 - tests/VBTests/bin/Debug/VBTests.dll.xml tests/CSTests/bin/Debug/CSTests.dll.xml <<'PY'
import os, sys, xml.etree.ElementTree as ET
p = f = s = 0
for x in sys.argv[1:]:
    if not os.path.exists(x):
        print('NO RESULTS', x, '-- its runner ended before writing them'); f += 1
        # The head of the runtime's crash report (what it got, the native frames, the innermost managed ones): a
        # long report's end alone leaves them out.
        log = x[:-4] + '.log'
        text = open(log, errors='replace').read() if os.path.exists(log) else ''
        for mark, n in (('Got a SIG', 1), ('* Assertion', 1), ('Native stacktrace:', 30), ('Managed Stacktrace:', 40)):
            if mark in text: print('\n'.join(text[text.index(mark):].split('\n\n')[0].splitlines()[:n]))
        continue
    root = ET.parse(x).getroot()
    for a in root.iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0)); s += int(a.get('skipped', 0))
    for t in root.iter('test'):
        if t.get('result') == 'Fail':
            print('FAILED', t.get('name'), '--', (t.findtext('failure/message') or '').strip()[:400])
print(f'{p} passed, {f} failed, {s} skipped')
PY
exit $status
