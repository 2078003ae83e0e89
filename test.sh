#!/bin/bash
# The one command that installs what is missing, starts PostgreSQL, builds everything and runs
# all tests. Ends with a line "N passed, N failed"; exits non-zero when anything fails.
set -e
cd "$(dirname "$0")"
. scripts/prepare.sh
bash db/load.sh "${AP7_TEST_DB:-ap220_test}"
. scripts/standins.sh
dotnet build tests/AP220.Tests/AP220.Tests.vbproj -nologo -v q -clp:ErrorsOnly
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
set +e
(cd run && HOME="$HOME_RUN" AP7_DB="${AP7_TEST_DB:-ap220_test}" timeout 3000 xvfb-run -a mono "$RUNNER" \
  ../EXE/AP220.Tests.dll -noshadow -parallel none -noautoreporters "$@") 2>&1 | tee run/test.log
rc=${PIPESTATUS[0]}
set -e
total=$(grep -o 'Total: [0-9]*' run/test.log | tail -1 | grep -o '[0-9]*')
failed=$(grep -o 'Failed: [0-9]*' run/test.log | tail -1 | grep -o '[0-9]*')
errors=$(grep -o 'Errors: [0-9]*' run/test.log | tail -1 | grep -o '[0-9]*')
total=${total:-0}; failed=$(( ${failed:-0} + ${errors:-0} ))
echo "$(( total - ${failed} )) passed, ${failed} failed"
[ "$rc" = 0 ] && [ "$total" -gt 0 ] && [ "$failed" = 0 ]
