#!/usr/bin/env bash
# Builds the services, the stand-ins and the tests, runs the tests under Mono and prints
# "N passed, N failed". Exits non-zero when a test fails.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/nunit.consolerunner/3.16.3/tools/nunit3-console.exe)
out=$PWD/tests/bin/Debug/net48
# The first commit's fixtures (namespace Cylatia.Web.SCWS.NUnit) need the live databases: not run.
mono "$runner" "$out/Tests.dll" --where "namespace =~ ^Tests" --noheader --result="$out/TestResult.xml" --work="$out" || true
run=$(grep -o '<test-run [^>]*>' "$out/TestResult.xml")
passed=$(sed -E 's/.* passed="([0-9]+)".*/\1/' <<<"$run")
failed=$(sed -E 's/.* failed="([0-9]+)".*/\1/' <<<"$run")
echo "$passed passed, $failed failed"
[ "$failed" = 0 ] && [ "$passed" -gt 0 ]
