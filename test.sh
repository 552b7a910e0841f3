#!/usr/bin/env bash
# Builds the library and its tests, then runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/VALRETIAFramework.Tests -c Release -nologo -v q
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
out=$(mktemp)
set +e
MONO_IOMAP=all mono "$runner" tests/VALRETIAFramework.Tests/bin/Release/net48/VALRETIAFramework.Tests.dll -noappdomain 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
set -e
# The summary line reads "Total: N, Errors: E, Failed: F, Skipped: S, ..."
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out" |
  { read -r t e f s; echo "$((t - e - f - s)) passed, $((e + f)) failed, $s skipped"; }
rm -f "$out"
exit "$rc"
