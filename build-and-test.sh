#!/usr/bin/env bash
# Builds both parts, the stand-ins and the host example, then runs every test under Mono in a
# virtual X display (Windows Forms needs one).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

for project in \
    002_PCF2PDN/src/PCF2PDN.vbproj \
    002_PCF2PDN/tests/PCF2PDN.Tests.vbproj \
    stubs/LicenseServer/LicenseServer.csproj \
    001_EXPORTPCF/src/EXPORTPCF.csproj \
    001_EXPORTPCF/example/HostExample.csproj \
    001_EXPORTPCF/tests/EXPORTPCF.Tests.csproj; do
    dotnet build "$project" -nologo -v quiet
done

packages=$(dotnet nuget locals global-packages -l | sed 's/^[^ ]* //')
xvfb-run -a mono "${packages}xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    002_PCF2PDN/tests/bin/Debug/net48/PCF2PDN.Tests.dll \
    001_EXPORTPCF/tests/bin/Debug/net48/EXPORTPCF.Tests.dll \
    -noshadow -parallel none
