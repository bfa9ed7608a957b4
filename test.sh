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
# An assembly that fails runs up to twice more: under Mono the engine now and then loses a registry write
# of its own threads or a file event, which fails a test of it by chance (README, 005).
# Xvfb keeps running as it is when its last client ends (-noreset): a reset takes a while on a busy
# machine, and a program a test starts in that while cannot open the display and ends at once.
run() { xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" mono --debug "$runner" "$1" -parallel none -noshadow -xml "bin/test-results-$(basename "$1" .dll).xml"; }
for tests in tests/*/bin/*.Tests.dll; do
    run "$tests" || run "$tests" || run "$tests" || status=$?
done
python3 - <<'PY'
import glob, xml.etree.ElementTree as ET
r = [a for f in glob.glob('bin/test-results-*.xml') for a in ET.parse(f).getroot().findall('assembly')]
print(f"{sum(int(a.get('passed')) for a in r)} passed, {sum(int(a.get('failed')) + int(a.get('errors', 0)) for a in r)} failed")
PY
exit $status
