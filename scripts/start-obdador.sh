#!/usr/bin/env bash
# Starts ObdaDor (the tray program) under Mono. Without a DISPLAY it starts Xvfb on :99 (or
# $OBDADOR_DISPLAY); trayer is the system tray its icon lives in.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/install.sh
dotnet build 005_ObdaDor/src/ObdaDor.vbproj -nologo -v q -clp:ErrorsOnly
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=":${OBDADOR_DISPLAY:-99}"
  Xvfb "$DISPLAY" -screen 0 1024x768x24 -nolisten tcp &
  sleep 1
fi
pgrep -x trayer >/dev/null || { trayer --edge bottom --align right --widthtype pixel --width 120 --height 40 --transparent false --tint 0xcccccc & sleep 1; }
exec mono 005_ObdaDor/src/bin/Debug/net48/ObdaDor.exe
