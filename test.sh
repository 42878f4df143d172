#!/usr/bin/env bash
# Builds the solution, then runs every test assembly under Mono with xunit's console runner.
set -eo pipefail
cd "$(dirname "$0")"
dotnet build Dalvitix.sln -nologo -v q
packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
total=0; failed=0; status=0
# Each assembly runs in the runner's own AppDomain: unloading a separate one at the end once left
# Mono spinning in a timer thread it was aborting, after every test had passed.
for dll in tests/*/bin/Debug/net48/*Tests.dll; do
  mono "$runner" "$dll" -noshadow -noappdomain | tee /tmp/dalvitix-xunit.log || status=1
  line=$(grep -E 'Total: [0-9]+' /tmp/dalvitix-xunit.log | tail -1)
  total=$((total + $(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line")))
  failed=$((failed + $(sed -E 's/.*Errors: ([0-9]+), Failed: ([0-9]+).*/\1+\2/' <<<"$line")))
done
echo "$((total - failed)) passed, $failed failed"
exit $status
