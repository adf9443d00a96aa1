#!/usr/bin/env bash
# Builds every part of the program, then runs all NUnit tests under Mono, inside Xvfb when no
# display exists. Its last line is "N passed, N failed", from the runner's own counts.
set -u
cd "$(dirname "$0")"
dotnet build All.slnx -nologo -v q -clp:ErrorsOnly || exit 1
runner=$HOME/.nuget/packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe
export MONO_IOMAP=all
x=(); [ -n "${DISPLAY:-}" ] || x=(xvfb-run -a -s "-screen 0 1280x1024x24")
"${x[@]}" mono "$runner" */tests/bin/Debug/*Tests.dll --noresult --labels=Off | tee /tmp/nunit.out
rc=${PIPESTATUS[0]}
summary=$(grep -m1 -E '^ *Test Count:' /tmp/nunit.out)
passed=$(echo "$summary" | sed -E 's/.*Passed: ([0-9]+).*/\1/')
failed=$(echo "$summary" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
echo "${passed:-0} passed, ${failed:-0} failed"
[ "$rc" -eq 0 ] && [ -n "$summary" ]
