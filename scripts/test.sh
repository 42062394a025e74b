#!/usr/bin/env bash
# Installs what is missing, builds both programs, starts the servers and runs all tests.
set -e
here=$(cd "$(dirname "$0")/.." && pwd)
bash "$here/scripts/install.sh"
bash "$here/scripts/servers.sh"
export MONO_IOMAP=all LANG=de_DE.UTF-8
dotnet build "$here/001_ElroRix/tests/ElroRix.Tests.vbproj" -c Release
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472)/xunit.console.exe
mono "$runner" "$here/001_ElroRix/tests/bin/Release/net48/ElroRix.Tests.dll" -parallel none
dotnet build "$here/002_Office365TokenGenerator/tests/Office365TokenGenerator.Tests.csproj" -c Release
cd "$here/002_Office365TokenGenerator/tests/bin/Release/net48"
xvfb-run -a mono "$runner" Office365TokenGenerator.Tests.dll
