#!/usr/bin/env bash
# Builds the plug-in, the stand-in host and the tests, then runs the tests. The canvas and the
# view are Windows Forms controls, so run it with a display: xvfb-run -a bash tests/run.sh
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/GHConstrains.Tests.vbproj -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
rc=0
mono "$runner" tests/bin/Debug/net48/GHConstrains.Tests.dll | tee "$log" || rc=$?
# The runner's summary as the plain closing line: N passed, N failed.
awk -F'[:,]' '/Total:/ {print "tests: " $2-$4-$6-$8 " passed, " $4+$6 " failed, " $8+0 " skipped"}' "$log"
rm -f "$log"
exit $rc
