#!/usr/bin/env bash
# Builds and starts the example host; without a display it runs under Xvfb. Arguments go to the
# program (a file to open instead of the default scene).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build example/Example.vbproj -nologo -v q
exe=example/bin/Debug/net48/GHConstrains.Example.exe
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe" "$@"; else exec xvfb-run -a mono "$exe" "$@"; fi
