#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono (the README's build-and-test command).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build SharePointFarmReporter.slnx -nologo -v q
export MONO_IOMAP=all
rc=0
xvfb-run -a mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" bin/SharePointFarmReporter.Tests.dll -parallel none -noshadow -xml bin/TestResults.xml || rc=$?
python3 -c "import xml.etree.ElementTree as E; a=E.parse('bin/TestResults.xml').find('assembly'); print(f\"{a.get('passed')} passed, {a.get('failed')} failed, {a.get('skipped')} skipped\")"
exit $rc
