#!/usr/bin/env bash
# Starts the stand-in database and the program, under Xvfb where no display is set.
set -euo pipefail
cd "$(dirname "$0")"
bash stubs/baza/baza.sh
dotnet build src/JKImportVATJPK.vbproj -nologo -v q
cd src/bin/Debug/net48
export LANG=pl_PL.UTF-8 MONO_IOMAP=all
if [ -n "${DISPLAY:-}" ]; then
    exec mono JKImportVATJPK.exe
else
    exec xvfb-run -a mono JKImportVATJPK.exe
fi
