#!/usr/bin/env bash
# Builds the program, its stand-ins and the tests, makes the test certificates, and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/GarlaRen.Tests/GarlaRen.Tests.vbproj -v q -nologo
out=tests/GarlaRen.Tests/bin/Debug/net48
# The jobs find DATA, temp and app.ini beside the entry program: the runner is copied beside the tests.
cp "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net452/xunit.* "$out"/
export MONO_IOMAP=all
set +e
xvfb-run -a mono "$out"/xunit.console.exe "$out"/GarlaRen.Tests.dll -noshadow -parallel none -xml "$out"/result.xml
rc=$?
set -e
python3 - "$out"/result.xml <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {int(a.get('skipped'))} skipped")
PY
exit $rc
