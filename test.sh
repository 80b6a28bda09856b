#!/bin/bash
# Test: builds the solution and runs every test project with xunit.console under mono, in a
# virtual X display. Prints the totals as "N passed, N failed"; exits non-zero when a test fails.
set -e
cd "$(dirname "$0")"
export VSB_HOST=${VSB_HOST:-127.0.0.1} VSB_USER=${VSB_USER:-vsbtest} VSB_PASSWORD=${VSB_PASSWORD:-vsbtest-Pass1}
export MONO_IOMAP=all
dotnet build GalveVio.slnx -nologo -v q
runner=$(find ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48 -name xunit.console.exe)
passed=0; failed=0; status=0
for project in tests/*/; do
    name=$(basename "$project")
    dll=$(find "$project"bin -name "$name.dll" -path "*net48*" | head -1)
    log=$(mktemp)
    xvfb-run -a mono "$runner" "$dll" 2>&1 | tee "$log" || status=1
    total=$(grep -Eo "Total: [0-9]+" "$log" | tail -1 | grep -Eo "[0-9]+")
    fail=$(grep -Eo "Failed: [0-9]+" "$log" | tail -1 | grep -Eo "[0-9]+")
    errors=$(grep -Eo "Errors: [0-9]+" "$log" | tail -1 | grep -Eo "[0-9]+")
    if [ -z "$total" ]; then status=1; continue; fi
    passed=$((passed + total - fail)); failed=$((failed + fail + errors))
done
echo "$passed passed, $failed failed"
[ "$status" = 0 ] && [ "$failed" = 0 ]
