#!/bin/bash
# Installs what is missing, starts MariaDB, builds, and runs the tests under Mono.
# The last line is "tests: N passed, N failed".
DIR="$(cd "$(dirname "$0")" && pwd)"
cd "$DIR"
if ! dpkg -s mono-complete mariadb-server >/dev/null 2>&1; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete mariadb-server >/dev/null
fi
./db.sh || { echo "tests: 0 passed, 1 failed"; exit 1; }
dotnet build tests -c Release -nologo -v q -clp:"ErrorsOnly;NoSummary" || { echo "tests: 0 passed, 1 failed"; exit 1; }
PACKAGES="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
OUT="$(mktemp)"
mono "$PACKAGES/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Release/net48/Tests.dll -parallel none -noshadow | tee "$OUT"
SUMMARY="$(grep -oE 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$OUT" | tail -1)"
rm -f "$OUT"
if [ -z "$SUMMARY" ]; then echo "tests: 0 passed, 1 failed"; exit 1; fi
read -r TOTAL ERRORS FAILED SKIPPED <<< "$(echo "$SUMMARY" | grep -oE '[0-9]+' | tr '\n' ' ')"
echo "tests: $((TOTAL - FAILED - SKIPPED)) passed, $((FAILED + ERRORS)) failed"
[ "$FAILED" -eq 0 ] && [ "$ERRORS" -eq 0 ] && [ "$TOTAL" -gt 0 ]
