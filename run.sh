#!/bin/bash
# ./run.sh CLASS METHOD [ARG ...]: builds if needed, starts MariaDB, and calls the method (README).
DIR="$(cd "$(dirname "$0")" && pwd)"
EXE="$DIR/example/bin/Release/net48/Example.exe"
if [ ! -f "$EXE" ] || [ -n "$(find "$DIR/src" "$DIR/stubs" "$DIR/example" -newer "$EXE" -type f -not -path '*/bin/*' -not -path '*/obj/*')" ]; then
    dotnet build "$DIR/example" -c Release -nologo -v q -clp:"ErrorsOnly;NoSummary" >&2 || exit 1
fi
"$DIR/db.sh" || exit 1
exec mono "$EXE" "$@"
