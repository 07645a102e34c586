#!/usr/bin/env bash
# Builds everything, starts MariaDB, the licensing stand-in and the site (scripts/start.sh), runs all tests, stops them.
set -o pipefail
cd "$(dirname "$0")/.."
root=$(pwd)
for v in 8.4.2 8.5.1; do
  dotnet build stubs/SetupTemplate -nologo -v q -p:Version=$v -o run/templates/$v || exit 1
done
trap 'bash scripts/stop.sh' EXIT
bash scripts/start.sh || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
(mono "$runner" "$root/tests/bin/Debug/net48/Tests.dll" -noshadow -xml "$root/run/results.xml")
python3 - "$root/run/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find("assembly")
p, f = int(a.get("passed")), int(a.get("failed")) + int(a.get("errors", "0"))
print(f"{p} passed, {f} failed")
sys.exit(1 if f or not p else 0)
PY
