#!/usr/bin/env bash
# Builds the script, the stand-in host and the tests, then runs the tests under Mono.
set -eo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! dpkg -s mono-devel libmono-system-windows-forms4.0-cil >/dev/null 2>&1; then
  sudo=""; [ "$(id -u)" = 0 ] || sudo="sudo"
  $sudo apt-get update -qq
  DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y -qq mono-devel libmono-system-windows-forms4.0-cil >/dev/null
fi
dotnet build tests/SupermanDotNet.Tests.vbproj -v q -nologo
packages=$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')
mono "$packages/nunit.consolerunner/3.22.0/tools/nunit3-console.exe" tests/bin/Debug/net48/SupermanDotNet.Tests.dll \
  --inprocess --noheader --result=tests/bin/TestResult.xml | tee tests/bin/console.txt
# One plain closing line: "N passed, N failed".
grep -m1 "Test Count:" tests/bin/console.txt | sed -E 's/.*Passed: ([0-9]+), Failed: ([0-9]+).*/tests: \1 passed, \2 failed/'
grep -q "Overall result: Passed" tests/bin/console.txt
