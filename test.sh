#!/bin/bash
# Clean start: builds, starts the servers and runs the xunit tests under Mono.
# "-appdomains denied": with an app domain, the runner hangs on Mono after a failed test.
set -e
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
cd "$ROOT"

# Stop servers an earlier start left, then remove the working folder
for p in fastcgi nginx standins; do
    if [ -f run/$p.pid ]; then
        kill "$(cat run/$p.pid)" 2>/dev/null || true
    fi
done
sleep 1
rm -rf run

dotnet build
bash "$ROOT/start.sh"

if [ ! -d tests ]; then
    echo "tests/ does not exist yet: skipping the xunit tests"
    exit 0
fi
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Debug/net48/Tests.dll -appdomains denied
