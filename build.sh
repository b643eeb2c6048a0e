#!/usr/bin/env bash
# Builds every project into bin/ and runs the tests under Mono with Xvfb.
# Last line: "N passed, N failed".
set -eo pipefail
cd "$(dirname "$0")"
bin=bin
dotnet build MapMarket.sln -nologo -v q -clp:ErrorsOnly
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/nunit.consolerunner/3.22.0/tools/nunit3-console.exe"
tests=$(ls "$bin"/*.Tests.dll)
rc=0
# A fresh home and temp folder for the run: Mono keeps file-dialog history and settings there, and
# its file dialogs list the whole folder a test saves in.
home=$(mktemp -d)
HOME="$home" TMPDIR="$home" LANG=ru_RU.UTF-8 xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" $tests --inprocess --noheader \
    --result="$bin/TestResult.xml" || rc=$?
python3 - "$bin/TestResult.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
r = ET.parse(sys.argv[1]).getroot()
print(f"{r.get('passed')} passed, {r.get('failed')} failed")
PY
rm -rf "$home"
exit $rc
