#!/usr/bin/env bash
# Builds every part and runs every test; ends with "N passed, N failed".
# net48 test assemblies run under Mono, net10.0 ones through dotnet test.
set -u
cd "$(dirname "$0")"
# One X server for every test: windows, and the programs the tests start, need a display. It does
# not reset when its last client goes, so a program started then still finds it.
if [ -z "${DISPLAY:-}" ]; then exec xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" "$PWD/$(basename "$0")" "$@"; fi
export MONO_IOMAP=all
dotnet build Program.slnx -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
results=$(mktemp -d)
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
for proj in tests/*/*.*proj; do
  name=$(basename "${proj%.*}")
  dir=$(dirname "$proj")
  if grep -q '<TargetFramework>net10.0' "$proj"; then
    dotnet test "$proj" --no-build -nologo --logger "trx;LogFileName=$results/$name.trx" > "$results/$name.log" 2>&1
  else
    (cd "$dir/bin/Debug" && mono "$runner" "$name.dll" -noshadow -parallel none -nologo -xml "$results/$name.xml") > "$results/$name.log" 2>&1
  fi
  if grep -qE '\[FAIL\]|Failed!' "$results/$name.log"; then grep -vE '^\s*$|^\s+at ' "$results/$name.log"; else grep -vE '^\s*$' "$results/$name.log" | tail -n 15; fi
done
python3 - "$results" <<'PY'
import glob, sys, xml.etree.ElementTree as ET
passed = failed = 0
for f in glob.glob(sys.argv[1] + "/*.xml"):
    for a in ET.parse(f).getroot().iter("assembly"):
        passed += int(a.get("passed")); failed += int(a.get("failed")) + int(a.get("errors", 0))
for f in glob.glob(sys.argv[1] + "/*.trx"):
    c = ET.parse(f).getroot().find(".//{*}Counters")
    passed += int(c.get("passed")); failed += int(c.get("failed")) + int(c.get("error"))
logs = [l for l in glob.glob(sys.argv[1] + "/*.log")]
expected = len(logs)
found = len(glob.glob(sys.argv[1] + "/*.xml")) + len(glob.glob(sys.argv[1] + "/*.trx"))
failed += expected - found  # a test assembly that did not run at all
print(f"{passed} passed, {failed} failed")
sys.exit(1 if failed else 0)
PY
