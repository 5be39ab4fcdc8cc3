#!/usr/bin/env bash
# Builds both programs, the stand-ins and the tests; "./build.sh test" then runs the tests
# under Xvfb (with openbox, so that windows get activated) and ends with "N passed, N failed".
set -e
cd "$(dirname "$0")"
projects="002_obsidian/src/obsidian.vbproj 001_obsidianpatch/src/obsidianpatch.vbproj 002_obsidian/tests/obsidian.tests.vbproj 001_obsidianpatch/tests/obsidianpatch.tests.vbproj stubs/uopatch/uopatch.vbproj stubs/uoclient/uoclient.vbproj"
tests="002_obsidian/tests/bin/Debug/net48/obsidian.tests.exe 001_obsidianpatch/tests/bin/Debug/net48/obsidianpatch.tests.exe"
for p in $projects; do dotnet build -nologo -v q "$p"; done
[ "$1" = test ] || exit 0
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/nunit.consolerunner/3.16.3/tools/nunit3-console.exe"
set +e
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1024x768x24" bash -c \
    'openbox >/dev/null 2>&1 & mono "$@" --noresult; rc=$?; kill %1; exit $rc' \
    - "$runner" $tests | tee /tmp/obsidian-tests.log
rc=${PIPESTATUS[0]}
grep -m1 "Test Count:" /tmp/obsidian-tests.log | sed -E 's/.*Passed: ([0-9]+), Failed: ([0-9]+).*/\1 passed, \2 failed/'
exit $rc
