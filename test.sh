#!/usr/bin/env bash
# Builds everything and runs all tests (C# and VB) under Mono and Xvfb; prints "N passed, N failed".
set -u
cd "$(dirname "$0")"
dotnet build ff45d001.slnx -nologo -v q || exit 1
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48" -name xunit.console.exe | head -1)
out=$(mktemp)
MONO_IOMAP=all xvfb-run -a mono "$runner" bin/*Tests/*Tests.dll -parallel none 2>&1 | tee "$out"
total=$(grep -oP 'Total: +\K[0-9]+' "$out" | paste -sd+ | bc)
failed=$(grep -oP '(Failed|Errors): +\K[0-9]+' "$out" | paste -sd+ | bc)
echo "$((total - failed)) passed, $failed failed"
[ "$total" -gt 0 ] && [ "$failed" -eq 0 ]
