#!/usr/bin/env bash
# Builds every project, starts what the tests need and runs the tests under Mono.
# Ends with a line "N passed, N failed"; exits non-zero when a test failed or the runner died first.
set -e
cd "$(dirname "$0")/.."
mkdir -p run
dotnet build BWReports.slnx -nologo -v q
bash scripts/start.sh
trap 'bash scripts/stop.sh' EXIT
runner=$(ls -d ~/.nuget/packages/nunit.consolerunner/*/tools/nunit3-console.exe | tail -1)
set +e
MONO_IOMAP=all mono "$runner" tests/bin/Debug/Tests.dll --inprocess --noresult --labels=Before > run/test-output.txt 2>&1
rc=$?
set -e
cat run/test-output.txt
line=$(grep -m1 "Test Count:" run/test-output.txt || true)
if [ -z "$line" ]; then
  echo "nunit3-console exited with code $rc without its summary (no \"Test Count:\" line): the tests did not run through" >&2
  exit 1
fi
passed=$(echo "$line" | sed -nE 's/.*Passed: ([0-9]+).*/\1/p'); failed=$(echo "$line" | sed -nE 's/.*Failed: ([0-9]+).*/\1/p')
echo "$passed passed, $failed failed"
if [ "$failed" != "0" ] || [ $rc -ne 0 ]; then
  echo "nunit3-console exited with code $rc" >&2
  exit 1
fi
