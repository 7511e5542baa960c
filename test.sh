#!/usr/bin/env bash
# Builds both programs, the stand-ins and the tests into out/ and the test folders, then runs the
# tests under Mono in a virtual display and prints "N passed, N failed".
set -u
cd "$(dirname "$0")"
dotnet build updater.slnx -nologo -v q || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
# A fresh HOME keeps the file dialogs from starting in a folder an earlier run left in ~/.mono.
export MONO_IOMAP=all XDG_DATA_HOME="$(mktemp -d)" CSR_DEVICES="$(mktemp -d)" HOME="$(mktemp -d)"
passed=0 failed=0
for tests in updaterPro/Tests/bin/Debug/net48/updaterPro.Tests.dll RomKeys/Tests/bin/Debug/net48/RomKeys.Tests.dll; do
  rm -f "$tests.xml"
  xvfb-run -a mono "$runner" "$tests" -noshadow -parallel none -xml "$tests.xml"
  p=$(grep -o 'passed="[0-9]*"' "$tests.xml" | head -1 | tr -dc 0-9)
  f=$(grep -o 'total="[0-9]*"' "$tests.xml" | head -1 | tr -dc 0-9)
  passed=$((passed + ${p:-0})) failed=$((failed + ${f:-1} - ${p:-0}))
done
echo "$passed passed, $failed failed"
[ "$failed" = 0 ]
