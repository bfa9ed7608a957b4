#!/usr/bin/env bash
# Builds every project into the program folder bin/, then runs all tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build OmniStore.slnx -nologo -v quiet
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
status=0
xvfb-run -a mono --debug "$runner" tests/*/bin/*.Tests.dll -parallel none -noshadow -xml bin/test-results.xml || status=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
r = ET.parse('bin/test-results.xml').getroot().findall('assembly')
print(f"{sum(int(a.get('passed')) for a in r)} passed, {sum(int(a.get('failed')) + int(a.get('errors', 0)) for a in r)} failed")
PY
exit $status
