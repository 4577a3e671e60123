#!/usr/bin/env bash
# Builds every project and runs the xunit tests under Mono; the last line reads "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")"
# The FTD2XX stand-in sets its events from a thread of its own, which needs Mono's preemptive
# thread suspension (see stubs/native/FTD2XX.DLL.c).
export MONO_IOMAP=all MONO_THREADS_SUSPEND=preemptive LD_LIBRARY_PATH="$PWD/stubs/bin" PATH="$PWD/stubs:$PATH"
make -s -C stubs
export FTD2XX_DEVICES="FT0001:Traffic Generator A,FT0002:Traffic Generator B" FTD2XX_DIR="$(mktemp -d)"
dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
# The runner runs from the tests' folder, where the program finds the files it keeps beside
# itself (Application.StartupPath), as it does when started.
cp "$packages"/xunit.runner.console/2.9.3/tools/net472/xunit.{console.exe,console.exe.config,runner.utility.net452.dll,runner.reporters.net452.dll} tests/bin/Debug/net48/
log=$(mktemp)
status=0
# The tests run in a network namespace of their own with only loopback, so the net servers'
# host address is loopback and nothing they send leaves this machine.
unshare --net sh -c 'ip link set lo up && exec "$@"' sh \
    mono tests/bin/Debug/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll -parallel none -noshadow -noappdomain 2>&1 | tee "$log" || status=$?
summary=$(grep -oE 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$log" | tail -1)
read -r total errors failed skipped <<<"$(echo "$summary" | grep -oE '[0-9]+' | tr '\n' ' ')"
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
exit $status
