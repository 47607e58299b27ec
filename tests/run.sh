#!/usr/bin/env bash
# Installs what a clean machine lacks (Debian's packages), builds the three programs and the
# tests, and runs the tests under Mono and Xvfb, each on a computer of its own below a new home
# folder. Ends with the line "N passed, N failed".
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
packages="mono-devel libmono-system-windows-forms4.0-cil xvfb xauth gcc python3"
if ! dpkg -s $packages > /dev/null 2>&1; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages > /dev/null
fi
cd "$root"
dotnet build DalnoLioC3D.slnx -nologo -v quiet
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
sandbox=$(mktemp -d)
trap 'rm -rf "$sandbox"' EXIT
mkdir -p "$sandbox/home/Desktop"
export HOME=$sandbox/home TEMP=$sandbox TMPDIR=$sandbox MONO_IOMAP=all PATH=$root/stubs/hosts/path:$PATH
cd tests/bin/Debug/net48
set +e
xvfb-run -a mono "$runner" Tests.dll -noshadow -parallel none "$@" | tee "$sandbox/tests.log"
status=${PIPESTATUS[0]}
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$sandbox/tests.log" | tail -1)
read -r total errors failed skipped <<< "$(echo "$summary" | tr -dc '0-9 ' | tr -s ' ')"
echo "$((total - errors - failed - skipped)) passed, $((failed + errors)) failed"
exit $status
