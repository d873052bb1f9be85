#!/bin/bash
# Builds every part and runs all the tests under Mono, each test assembly in its own process
# (Windows Forms under Xvfb), with the local servers that the network monitor tests check.
set -e
cd "$(dirname "$0")"
dotnet build NSWinAgent.sln
export MONO_IOMAP=all
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
servers=$(bash AlvaRa/test/servers.sh)
trap 'bash AlvaRa/test/servers.sh stop "$servers"' EXIT
for tests in */test/bin/Debug/net48/*.Tests.dll; do
    xvfb-run -a mono "$runner" "$tests"
done
