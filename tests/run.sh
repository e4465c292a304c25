#!/usr/bin/env bash
# Builds every project and runs the xunit tests under Mono (in Xvfb where it is installed).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build JobClient.slnx -nologo -v q
export PATH="$PWD/stubs/os-programs:$PATH"
TMPDIR="$(mktemp -d)"
export TMPDIR
runner="$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)"
xvfb=()
command -v xvfb-run >/dev/null && xvfb=(xvfb-run -a)
set +e
timeout 1200 "${xvfb[@]}" mono "$runner" tests/bin/Debug/Tests.dll -parallel none | tee "$TMPDIR/xunit.txt"
status=${PIPESTATUS[0]}
set -e
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$TMPDIR/xunit.txt" | tail -1 |
  while read -r total errors failed skipped; do echo "tests: $((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; done
exit "$status"
