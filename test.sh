#!/usr/bin/env bash
# Builds every part, the stand-ins and the tests, then runs all tests under Mono (Xvfb gives Windows Forms a display).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all MONO_MANAGED_WATCHER=1
dotnet build ELVATIA.slnx -c Release -v q -nologo
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Release/Tests.dll -noshadow
