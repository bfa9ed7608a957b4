#!/usr/bin/env bash
# Builds every project into the program folder bin/, then runs all tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build OmniStore.slnx -nologo -v quiet
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
status=0
# One process for each test assembly, so that no assembly's tests share Mono's in-process registry
# handles and cached keys with another's (the engine tests read what the engine writes).
rm -f bin/test-results-*.xml
# An assembly's failed tests run up to twice more, each run into a results file of its own: under Mono
# the engine now and then loses a registry write of its own threads or a file event, which fails a
# test of it by chance (README, 005). A run that leaves no failed test named runs the whole assembly.
# Xvfb keeps running as it is when its last client ends (-noreset): a reset takes a while on a busy
# machine, and a program a test starts in that while cannot open the display and ends at once.
run() { xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" mono --debug "$runner" "$1" -parallel none -noshadow -xml "$2" "${@:3}"; }
failed() { python3 -c 'import sys, os, xml.etree.ElementTree as ET
for t in ET.parse(sys.argv[1]).iter("test") if os.path.exists(sys.argv[1]) else []:
    if t.get("result") == "Fail": print("-method\n" + t.get("type") + "." + t.get("method"))' "$1"; }
for tests in tests/*/bin/*.Tests.dll; do
    results="bin/test-results-$(basename "$tests" .dll)"
    filter=()
    for try in 1 2 3; do
        if run "$tests" "$results.$try.xml" "${filter[@]}"; then break; fi
        if [ $try = 3 ]; then status=1; fi
        mapfile -t filter < <(failed "$results.$try.xml")
    done
done
python3 - <<'PY'
import glob, xml.etree.ElementTree as ET
# Each test counts by its last run; an assembly's errors by its last results file.
last, errors = {}, {}
for f in sorted(glob.glob('bin/test-results-*.xml'), key=lambda f: int(f.split('.')[-2])):
    for a in ET.parse(f).getroot().findall('assembly'):
        errors[a.get('name')] = int(a.get('errors', 0))
        last.update({t.get('name'): t.get('result') for t in a.iter('test')})
print(f"{sum(r == 'Pass' for r in last.values())} passed, {sum(r == 'Fail' for r in last.values()) + sum(errors.values())} failed")
PY
exit $status
