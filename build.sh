#!/usr/bin/env bash
# ./build.sh        builds the solution (Release)
# ./build.sh test   builds it and runs every test assembly under Mono, closing with "N passed, N failed"
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build auditBackend.sln -c Release -nologo -v q -clp:ErrorsOnly
[ "${1:-}" = test ] || exit 0
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
mkdir -p TestResults
dlls=$(ls tests/*/bin/Release/net48/*Tests.dll)
set +e
# the settings screen's tests need a display: Xvfb where it is installed
x=""; command -v xvfb-run >/dev/null && x="xvfb-run -a"
$x mono "$runner" $dlls -noshadow -nologo -xml TestResults/results.xml
rc=$?
set -e
[ -f TestResults/results.xml ] || { echo "0 passed, 1 failed"; exit 1; }
count() { grep -o '<assembly [^>]*' TestResults/results.xml | grep -o " $1=\"[0-9]*\"" | grep -o '[0-9]*' | awk '{s+=$1} END {print s+0}' || true; }
passed=$(count passed); failed=$(count failed)
echo "$passed passed, $failed failed"
[ "$rc" -eq 0 ] && [ "$failed" -eq 0 ]
