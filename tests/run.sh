#!/usr/bin/env bash
# Builds the service, the LWRP device stand-in and the tests, then runs the tests under Mono inside
# a private network namespace with multicast on lo. Results go to tests/results.xml.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build stubs/LwrpDevice/LwrpDevice.vbproj -nologo -v q
dotnet build tests/LivewireWebService.Tests.vbproj -nologo -v q
out=tests/bin/Debug/net48
rm -rf "$out/logs" "$out/Settings.xml" "$out"/bdsserver*.db
# The runner is copied beside the tests, so that the service's base directory is that folder.
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.{console.exe,console.exe.config,runner.*.dll} "$out"/
runner=xunit.console.exe
results=$(pwd)/tests/results.xml
cd "$out"
MONO_IOMAP=all unshare -n sh -c "ip link set lo up; ip link set lo multicast on; ip route add 224.0.0.0/4 dev lo;
  mono --debug $runner LivewireWebService.Tests.dll -noshadow -noappdomain -nologo -xml $results"
