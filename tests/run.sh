#!/usr/bin/env bash
# Builds the library and runs its tests against the local PostgreSQL server, which it starts and
# loads from db/ first. Prints a closing line "N passed, N failed" and keeps dotnet test's exit code.
cd "$(dirname "$0")/.."
bash db/setup.sh || exit 1
export LANG=de_DE.UTF-8 DOTNET_CLI_UI_LANGUAGE=en MONO_IOMAP=all PATH="$PWD/stubs:$PATH"
log=$(mktemp)
dotnet test tests/GalroRio.Tests --blame-hang-timeout 120s "$@" 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
line=$(grep -E "(Passed|Failed)!" "$log" | tail -1)
passed=$(echo "$line" | sed -n 's/.*Passed: *\([0-9]*\).*/\1/p')
failed=$(echo "$line" | sed -n 's/.*Failed: *\([0-9]*\).*/\1/p')
echo "${passed:-0} passed, ${failed:-0} failed"
exit $rc
