#!/usr/bin/env bash
# The one test command: installs what is missing, builds the solution, starts the local services
# and runs every test project under Mono, in the practice's locale (en-AU) as the service runs, then stops the services.
set -u
ROOT=$(cd "$(dirname "$0")/.." && pwd)
cd "$ROOT"
bash scripts/install.sh || exit 1
dotnet build Clinic.sln -v q -nologo || exit 1
bash scripts/services.sh start || { bash scripts/services.sh stop; exit 1; }
trap 'bash scripts/services.sh stop' EXIT
. scripts/env.sh
RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
rc=0
mkdir -p .run/results
for dll in tests/*/bin/Debug/net48/*Tests.dll; do
  name=$(basename "$dll" .dll)
  LANG=en_AU.UTF-8 xvfb-run -a mono "$RUNNER" "$dll" -noappdomain -parallel none -xml ".run/results/$name.xml" || rc=1
done
python3 - .run/results/*.xml <<'PY'
import sys, xml.etree.ElementTree as ET
p = f = s = 0
for x in sys.argv[1:]:
    for a in ET.parse(x).getroot().iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0)); s += int(a.get('skipped', 0))
print(f'{p} passed, {f} failed, {s} skipped')
PY
exit $rc
