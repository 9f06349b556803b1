#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Xvfb with stubs/ first on PATH.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/Sauvegardepro.Tests.vbproj
packages=${NUGET_PACKAGES:-$HOME/.nuget/packages}
export PATH="$PWD/stubs:$PATH" MONO_IOMAP=all
xvfb-run -a mono "$packages/nunit.consolerunner/3.22.0/tools/nunit3-console.exe" \
    tests/bin/Debug/net48/Sauvegardepro.Tests.dll --inprocess
