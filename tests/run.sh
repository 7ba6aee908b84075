#!/usr/bin/env bash
# Builds the program, its stand-ins and the tests, puts the test certificates into a store of
# their own, and runs the tests under Mono (the stand-ins start inside the test process).
# Extra arguments go to the xunit runner, e.g. -class GarlaRen.Tests.InvoiceSigningTests
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/GarlaRen.Tests/GarlaRen.Tests.vbproj -v q -nologo
out=tests/GarlaRen.Tests/bin/Debug/net48
# The jobs find DATA, temp and the .ini files beside the entry program: the runner is copied beside the tests.
cp "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net452/xunit.* "$out"/
rm -rf "$out"/DATA "$out"/temp "$out"/log
# Mono's certificate store lives under XDG_CONFIG_HOME: a fresh one holds the seller's and the buyer's token.
export XDG_CONFIG_HOME="$(mktemp -d)"
bash stubs/make-cert.sh 0100000001 "CONG TY BAN HANG THU NGHIEM" "$XDG_CONFIG_HOME/tokens" >/dev/null
bash stubs/make-cert.sh 0100000002 "NGUOI MUA THU NGHIEM" "$XDG_CONFIG_HOME/tokens" >/dev/null
export MONO_IOMAP=all
set +e
timeout 2400 xvfb-run -a mono "$out"/xunit.console.exe "$out"/GarlaRen.Tests.dll -noshadow -noappdomain -parallel none -xml "$out"/result.xml "$@"
rc=$?
set -e
python3 - "$out"/result.xml <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {int(a.get('skipped'))} skipped")
PY
exit $rc
