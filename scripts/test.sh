#!/usr/bin/env bash
# Installs what is missing, builds both programs, starts the servers and runs all tests.
set -e
here=$(cd "$(dirname "$0")/.." && pwd)
bash "$here/scripts/install.sh"
bash "$here/scripts/servers.sh"
export MONO_IOMAP=all LANG=de_DE.UTF-8
dotnet build "$here/ElroRix/tests/ElroRix.Tests.vbproj" -c Release
# The runner sits beside the tests and runs them in its own AppDomain, so that BaseDirectory is the
# tests' folder with its trailing slash, as the service's code expects (BaseDirectory & "elrorix.ini").
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472)
cd "$here/ElroRix/tests/bin/Release/net48"
cp "$runner"/* .
mono xunit.console.exe ElroRix.Tests.dll -parallel none -noappdomain
dotnet build "$here/Office365TokenGenerator/tests/Office365TokenGenerator.Tests.csproj" -c Release
cd "$here/Office365TokenGenerator/tests/bin/Release/net48"
xvfb-run -a mono "$runner/xunit.console.exe" Office365TokenGenerator.Tests.dll
