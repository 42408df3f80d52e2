#!/usr/bin/env bash
# Builds every part in ZalteRex.slnx and runs both test projects under Mono; prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
out=$(mktemp)
dotnet test ZalteRex.slnx 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
grep -E "^(Passed|Failed)!" "$out" | sed -E 's/.*Failed: *([0-9]+), Passed: *([0-9]+).*/\1 \2/' |
  awk '{f+=$1; p+=$2} END {printf "%d passed, %d failed\n", p, f}'
rm -f "$out"
exit $rc
