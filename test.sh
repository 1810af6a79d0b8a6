#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono (the README's build-and-test command).
# Starts the SQL Server stand-in (output in bin/sqlserver.log) when nothing answers on 127.0.0.1:1433.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build SharePointFarmReporter.slnx -nologo -v q
export MONO_IOMAP=all
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  SPFR_SQL_DATA="${SPFR_SQL_DATA:-$(mktemp -d)}" mono bin/SqlServerStandIn.exe > bin/sqlserver.log 2>&1 &
  trap "kill $! 2>/dev/null" EXIT
  sleep 2
fi
# libgdiplus at times aborts in a font finalizer, and Mono's crash dump can then hang:
# a run that crashes or passes the time limit (exit code 124 or more) is run again, at most three times.
rm -f bin/TestResults.xml
for attempt in 1 2 3; do
  rc=0
  xvfb-run -a timeout -k 10 600 mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" bin/SharePointFarmReporter.Tests.dll -parallel none -noshadow -xml bin/TestResults.xml || rc=$?
  [ "$rc" -lt 124 ] || [ "$attempt" = 3 ] && break
  echo "Test run $attempt ended with exit code $rc; running the tests again."
done
python3 -c "import xml.etree.ElementTree as E; a=E.parse('bin/TestResults.xml').find('assembly'); print(f\"{a.get('passed')} passed, {a.get('failed')} failed, {a.get('skipped')} skipped\")"
exit $rc
