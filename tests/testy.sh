#!/usr/bin/env bash
# Builds the program, the library, the stand-ins and the tests, (re)creates the stand-in database
# and runs the tests under Xvfb with a Polish culture and a registry of their own.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/baza/baza.sh
dotnet build tests/JKImportVATJPK.Tests.vbproj -nologo -v q
pakiety=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
rejestr=$(mktemp -d)
mkdir -p tests/wyniki
set +e
HOME="$rejestr" LANG=pl_PL.UTF-8 MONO_IOMAP=all xvfb-run -a mono "$pakiety/nunit.consolerunner/3.16.3/tools/nunit3-console.exe" \
    tests/bin/Debug/net48/JKImportVATJPK.Tests.dll --noheader --work=tests/wyniki
wynik=$?
set -e
rm -rf "$rejestr"
# The closing line: how many passed and failed.
python3 - tests/wyniki/TestResult.xml <<'PY'
import sys, xml.etree.ElementTree as ET
r = ET.parse(sys.argv[1]).getroot()
print(f"{r.get('passed')} passed, {r.get('failed')} failed")
PY
exit $wynik
