#!/usr/bin/env bash
# Starts the AR server stand-in (stubs/ArServer) on 127.0.0.1:443 for api.dalrelio.example and
# ar.dalrelio.example. Usage: scripts/start-arserver.sh [FOLDER]; the API key it accepts is
# $DALRELIO_AR_API_KEY (the key F_ExportAR reads too), "local-ar-key" when unset.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/install.sh
dotnet build stubs/ArServer/ArServer.vbproj -nologo -v q -clp:ErrorsOnly
exec mono stubs/ArServer/bin/Debug/net48/ArServer.exe --folder "${1:-.tools/ar/store}" --api-key "${DALRELIO_AR_API_KEY:-local-ar-key}"
