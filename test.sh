#!/usr/bin/env bash
# Builds every project of the solution and runs every test under Mono.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build CalraVia.slnx -nologo -v:q
# the serial ports of the tests are pty pairs: SerialPort opens them with this shim loaded
shim=$(bash stubs/SerialPair/serialpair.sh --build)
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
out=$(mktemp)
status=0
xvfb-run -a env LD_PRELOAD="$shim" mono "$runner" \
  tests/CalraVia.Tests/bin/Debug/net48/CalraVia.Tests.dll \
  tests/PIProviderLowLevel.Tests/bin/Debug/net48/PIProviderLowLevel.Tests.dll \
  -noshadow -noappdomain -noclass CalraVia.Tests.DirectorTests 2>&1 | tee "$out" || status=$?
# the main program holds process-wide singletons: its tests run in a process of their own
xvfb-run -a mono "$runner" tests/CalraVia.Tests/bin/Debug/net48/CalraVia.Tests.dll \
  -noshadow -noappdomain -class CalraVia.Tests.DirectorTests 2>&1 | tee -a "$out" || status=$?
# the plain closing line: N passed, N failed
grep -E '^\s+\S+\s+Total: ' "$out" | sed -E 's/.*Total: *([0-9]+), Errors: *([0-9]+), Failed: *([0-9]+), Skipped: *([0-9]+).*/\1 \2 \3 \4/' |
  awk '{t+=$1; e+=$2; f+=$3; s+=$4} END {printf "%d passed, %d failed, %d skipped\n", t-e-f-s, e+f, s}'
rm -f "$out"
exit $status
