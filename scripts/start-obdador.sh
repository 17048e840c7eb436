#!/usr/bin/env bash
# Starts ObdaDor (the tray program) under Mono. Without a DISPLAY it starts Xvfb on :99 (or
# $OBDADOR_DISPLAY); trayer is the system tray its icon lives in.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/install.sh
dotnet build 005_ObdaDor/src/ObdaDor.vbproj -nologo -v q -clp:ErrorsOnly
# The programs the menu ends and starts: the SLDWORKS.exe stand-in, registered on the first start
# as version 2024 in Mono's registry (HKLM SOFTWARE\WOW6432Node\SolidWorks\IM InstallDir2024),
# and the explorer.exe stand-in, found on PATH.
for stub in stubs/SolidWorks/SldworksProcess/SldworksProcess.vbproj stubs/Explorer/Explorer.vbproj; do
  dotnet build "$stub" -nologo -v q -clp:ErrorsOnly
done
im="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/wow6432node/solidworks/im"
if [ ! -f "$im/values.xml" ]; then
  mkdir -p "$im"
  printf '<values>\n<value name="InstallDir2024"\ntype="string">%s</value>\n</values>\n' \
    "$PWD/stubs/SolidWorks/SldworksProcess/bin/Debug/net48" > "$im/values.xml"
fi
export PATH="$PWD/stubs/Explorer/bin/Debug/net48:$PATH"
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=":${OBDADOR_DISPLAY:-99}"
  Xvfb "$DISPLAY" -screen 0 1024x768x24 -nolisten tcp &
  sleep 1
fi
pgrep -x trayer >/dev/null || { trayer --edge bottom --align right --widthtype pixel --width 120 --height 40 --transparent false --tint 0xcccccc & sleep 1; }
exec mono 005_ObdaDor/src/bin/Debug/net48/ObdaDor.exe
