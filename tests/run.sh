#!/usr/bin/env bash
# Builds and runs the tests under Mono and Xvfb; prints the totals as "N passed, N failed".
cd "$(dirname "$0")/.."
dotnet build tests/ExpSuite.Tests.vbproj || exit 1
runner=$(find ~/.nuget/packages/xunit.runner.console -name xunit.console.exe -path '*net48/*' | head -1)
mkdir -p tests/bin/run && cd tests/bin/run && rm -f result.xml
MONO_IOMAP=all xvfb-run -a mono "$runner" ../Debug/net48/ExpSuite.Tests.dll -parallel none -xml result.xml
rc=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("result.xml").getroot().find("assembly")
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
PY
exit $rc
