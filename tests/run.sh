#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in on MELBELIX_SQL_PORT (14330 unless set) with a
# fresh data folder, runs the tests under Mono with a virtual display, then stops the stand-in.
set -uo pipefail
cd "$(dirname "$0")/.."
export MELBELIX_SQL_PORT=${MELBELIX_SQL_PORT:-14330} MONO_IOMAP=all
dotnet build MelbeLix.slnx -v q -nologo -clp:ErrorsOnly || exit 1
work=$(mktemp -d)
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$MELBELIX_SQL_PORT" "$work/data" > "$work/server.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$MELBELIX_SQL_PORT) 2>/dev/null && break; sleep 0.2; done
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
xvfb-run -a mono "$packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe" \
  tests/MelbeLix.Tests/bin/Debug/net48/MelbeLix.Tests.dll --work="$work" --noheader "$@"
rc=$?
result=$(grep -m1 -o '<test-run [^>]*>' "$work/TestResult.xml" 2>/dev/null)
passed=$(grep -o ' passed="[0-9]*"' <<<"$result" | grep -o '[0-9]*')
failed=$(grep -o ' failed="[0-9]*"' <<<"$result" | grep -o '[0-9]*')
echo "${passed:-0} passed, ${failed:-0} failed"
exit $rc
