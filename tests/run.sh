#!/bin/bash
# Builds the module, the stand-ins and the tests, starts the MariaDB stand-in and Xvfb, runs the
# tests under Mono and ends with "N passed, N failed".
set -e
cd "$(dirname "$0")/.."
dotnet build tests/HMapVerkDB2Tests.vbproj -nologo -v q
dotnet build stubs/AcadHost/AcadHost.vbproj -nologo -v q
bash stubs/mariadb/mariadb-standin.sh
# Xvfb takes the first free display and writes its number once it accepts connections.
DISPFILE=$(mktemp)
Xvfb -displayfd 3 -screen 0 1280x1024x24 3>"$DISPFILE" >/dev/null 2>&1 &
XVFB=$!
trap 'kill $XVFB 2>/dev/null' EXIT
for i in $(seq 100); do [ -s "$DISPFILE" ] && break; sleep 0.2; done
export DISPLAY=":$(head -1 "$DISPFILE")"
export USERNAME="${USERNAME:-$(whoami)}" XDG_DATA_HOME="$(mktemp -d)"
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
set +e
mono "$RUNNER" tests/bin/Debug/HMapVerkDB2Tests.dll -parallel none -noshadow | tee "$XDG_DATA_HOME/out.txt"
RC=${PIPESTATUS[0]}
set -e
SUMMARY=$(grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*" "$XDG_DATA_HOME/out.txt" | tail -1)
read -r TOTAL ERRORS FAILED SKIPPED <<< "$(echo "$SUMMARY" | tr -dc '0-9 ' | xargs)"
echo "$((TOTAL - ERRORS - FAILED - SKIPPED)) passed, $((FAILED + ERRORS)) failed, $SKIPPED skipped"
[ -n "$SUMMARY" ] && [ "$RC" -eq 0 ] && [ "$TOTAL" -gt 0 ]
