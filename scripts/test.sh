#!/usr/bin/env bash
# Installs what is missing, builds the whole solution and runs every test assembly under Mono
# inside Xvfb; ends with one line "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/install.sh
dotnet build All.sln -nologo -v q -clp:ErrorsOnly
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
rm -rf TestResults
mkdir -p TestResults
results=()
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  name=$(basename "$dll" .dll)
  xvfb-run -a mono "$runner" "$dll" -noshadow -nologo -xml "TestResults/$name.xml" || true
  results+=("TestResults/$name.xml")
done
python3 - "${results[@]}" <<'PY'
import sys, xml.etree.ElementTree as ET
passed = failed = 0
for path in sys.argv[1:]:
    try:
        for asm in ET.parse(path).getroot().iter("assembly"):
            passed += int(asm.get("passed", 0))
            failed += int(asm.get("failed", 0)) + int(asm.get("errors", 0))
    except (OSError, ET.ParseError):
        print(f"{path}: no results (the runner crashed)")
        failed += 1
print(f"{passed} passed, {failed} failed")
sys.exit(1 if failed or not passed else 0)
PY
