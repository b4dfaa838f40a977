#!/usr/bin/env bash
# Builds the program, the SQL Server stand-in and the tests, starts the stand-in on a fresh data
# folder, runs the tests under Mono and Xvfb, and stops the stand-in.
set -euo pipefail
root="$(cd "$(dirname "$0")/.." && pwd)"
port="${NALEZNOSCI_PORT:-14331}"
dotnet build "$root/src/NaleznosciMagazyn.vbproj" -c Release -nologo -v q
dotnet build "$root/stubs/SqlServerStandIn/SqlServerStandIn.vbproj" -c Release -nologo -v q
dotnet build "$root/tests/NaleznosciMagazyn.Tests/NaleznosciMagazyn.Tests.vbproj" -c Release -nologo -v q
# Form1 finds its script file beside the program it runs in, here the runner, whose folder has a
# dot in its path as a user's folder may. A message box that no test answers would wait forever,
# hence the timeout.
run=/tmp/naleznosci.testy
data="$(mktemp -d)"
rm -rf "$run" && mkdir -p "$run"
cp -r "$root/tests/NaleznosciMagazyn.Tests/bin/Release/net48/." "$run/"
packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
cp -r "$packages/xunit.runner.console/2.9.3/tools/net48/." "$run/"
dotnet "$root/stubs/SqlServerStandIn/bin/Release/net10.0/SqlServerStandIn.dll" "$port" "$data" > "$data/standin.log" 2>&1 &
standin=$!
# The tests save database choices where the program keeps its own (CommonApplicationData under
# Mono); the user's choice is put back afterwards.
choice="/usr/share/GET IT/NaleznosciMagazynGT/konfiguracja_bazy.xml"
[ -f "$choice" ] && cp "$choice" "$data/choice.xml"
trap 'kill $standin 2>/dev/null || true; if [ -f "$data/choice.xml" ]; then cp "$data/choice.xml" "$choice"; else rm -f "$choice"; fi; rm -rf "$data"' EXIT
for i in $(seq 1 50); do grep -q listening "$data/standin.log" && break; sleep 0.2; done
cd "$run"
status=0
NALEZNOSCI_SERWER="127.0.0.1,$port" LANG=pl_PL.UTF-8 MONO_IOMAP=all \
  timeout 900 xvfb-run -a mono "$run/xunit.console.exe" "$run/NaleznosciMagazyn.Tests.dll" -noappdomain -parallel none "$@" | tee "$data/tests.log" || status=$?
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$data/tests.log" | tail -n 1 | tr -dc '0-9 ')
read -r total errors failed skipped <<< "$summary"
echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
exit $status
