#!/usr/bin/env bash
# Builds the library, its example and its tests, then runs the tests under Mono inside Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build example/Example.vbproj
dotnet build tests/Tests.vbproj
packages="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
timeout 300 xvfb-run -a -s "-screen 0 1280x1024x24" mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/bin/Debug/net48/Tests.dll -parallel none -noshadow
