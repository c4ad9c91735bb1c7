#!/usr/bin/env bash
# Builds everything and runs the tests (the README's test command).
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/db.sh sdone >/dev/null
dotnet build tests/Tests.vbproj -c Release -nologo -v q
out=tests/bin/Release/net48
# The runner sits beside the add-on's files, which the add-on reads beside its executable.
cp -n "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/* "$out"/
export MONO_IOMAP=all
cd "$out"
# Mono's X11 driver crashes now and then (SIGSEGV in XDrawLine) while WinForms windows paint; a run that
# dies by a signal (not one with failed tests) is run once more.
rc=0; xvfb-run -a mono xunit.console.exe SD_One.Tests.dll -noshadow -parallel none || rc=$?
if [ "$rc" -ge 128 ]; then
  echo "test runner crashed (exit $rc): running the tests once more"
  xvfb-run -a mono xunit.console.exe SD_One.Tests.dll -noshadow -parallel none
else
  exit "$rc"
fi
