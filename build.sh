#!/usr/bin/env bash
# Builds every project of camserver.sln (and the native stand-ins under stubs/) and runs
# the xunit tests under Mono. Results go to TestResults/*.xml.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build camserver.sln -nologo -v q -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
rm -rf TestResults && mkdir -p TestResults
rc=0
for t in tests/vb/bin/Debug/vbtests.dll tests/cs/bin/Debug/cstests.dll; do
    # a test run that hangs gets Mono's thread dump (SIGQUIT) after 20 minutes, then is ended
    timeout -k 20 -s QUIT 1200 mono "$runner" "$t" -noshadow -parallel none -xml "TestResults/$(basename "$t" .dll).xml" || rc=1
done
exit $rc
