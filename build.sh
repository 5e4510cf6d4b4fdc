#!/bin/bash
# Builds both parts, the stand-in meter and the test projects, then runs every test under Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build 02212100R1000/test/02212100R1000.Tests.csproj
dotnet build 02212121R0100/test/02212121R0100.Tests.vbproj
runner=~/.nuget/packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe
for dll in 02212100R1000/test/bin/Debug/net48/02212100R1000.Tests.dll 02212121R0100/test/bin/Debug/net48/02212121R0100.Tests.dll; do
  MONO_IOMAP=all xvfb-run -a mono "$runner" "$dll" --inprocess --noresult
done
