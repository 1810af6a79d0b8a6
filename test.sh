#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono (the README's build-and-test command).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build SharePointFarmReporter.slnx -nologo -v q
export MONO_IOMAP=all
xvfb-run -a mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" bin/SharePointFarmReporter.Tests.dll -parallel none -noshadow
