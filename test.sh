#!/usr/bin/env bash
# Builds the solution and runs every test project under Mono (WinForms tests under Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build KConfig.slnx -nologo -v q
export MONO_IOMAP=all
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
rc=0
for t in tests/*/bin/Debug/net48/*.Tests.dll; do
  (cd "$(dirname "$t")" && xvfb-run -a mono "$runner" "$(basename "$t")" -noshadow) || rc=1
done
exit $rc
