#!/bin/bash
# Builds everything and runs every test under Mono and Xvfb, each run with its own scratch
# ApplicationData and temp folders; ends with the line "N passed, N failed".
cd "$(dirname "$0")/.."
dotnet build LanteRa.slnx -c Release -nologo -v q || exit 1
scratch=$(mktemp -d)
mkdir -p "$scratch/config" "$scratch/tmp"
export MONO_IOMAP=all MONO_BROWSER_ENGINE=webkit XDG_CONFIG_HOME="$scratch/config" TMPDIR="$scratch/tmp"
unset http_proxy
# An Xvfb of its own, used once it says it is ready (xvfb-run -a could hand out a display too early);
# -noreset keeps it from resetting, and refusing connections, when a client leaves.
Xvfb -displayfd 3 -screen 0 1280x1024x24 -nolisten tcp -noreset 3>"$scratch/display" 2>/dev/null &
xvfb=$!
until [ -s "$scratch/display" ]; do sleep 0.1; done
DISPLAY=:$(cat "$scratch/display") timeout 600 mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  tests/LanteRa.Tests/bin/Release/net48/LanteRa.Tests.dll -noshadow -xml "$scratch/result.xml"
status=$?
kill $xvfb; wait $xvfb 2>/dev/null  # gone before the next run picks a display
passed=$(grep -o 'passed="[0-9]*"' "$scratch/result.xml" 2>/dev/null | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' "$scratch/result.xml" 2>/dev/null | head -1 | tr -dc 0-9)
[ -z "$passed$failed" ] && status=1
echo "${passed:-0} passed, ${failed:-1} failed"
exit $status
