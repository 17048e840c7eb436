#!/usr/bin/env bash
# Installs what a new machine lacks to build, start and test the project (skips what is there).
set -euo pipefail
packages=(mono-complete xvfb xauth trayer openssl ca-certificates nodejs)
need=()
command -v npm >/dev/null 2>&1 || need+=(npm)
for pkg in "${packages[@]}"; do
  dpkg -s "$pkg" >/dev/null 2>&1 || need+=("$pkg")
done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
# Mono's registry stands in for Windows'. Windows gives every machine a MachineGuid when it is
# installed; give Mono's registry this machine's (from /etc/machine-id, else a new one) once.
crypto=/etc/mono/registry/LocalMachine/software/microsoft/cryptography
if [ ! -f "$crypto/values.xml" ]; then
  id=$(tr -d '-' < /etc/machine-id 2>/dev/null || true)
  [ ${#id} -eq 32 ] || id=$(tr -d '-' < /proc/sys/kernel/random/uuid)
  mkdir -p "$crypto"
  printf '<values>\n  <value name="MachineGuid" type="string">%s-%s-%s-%s-%s</value>\n</values>\n' \
    "${id:0:8}" "${id:8:4}" "${id:12:4}" "${id:16:4}" "${id:20:12}" > "$crypto/values.xml"
fi
# npm tools, into the project's own git-ignored .tools folder: gltf-transform (GLB normalising
# and Draco compression for PRIVORIX, found through PLOTT3D_DRACO_CLI / PLOTT3D_NODE_EXE).
tools="$(cd "$(dirname "$0")/.." && pwd)/.tools"
if [ ! -e "$tools/draco/node_modules/@gltf-transform/cli/bin/cli.js" ]; then
  mkdir -p "$tools/draco"
  npm install --prefix "$tools/draco" --no-audit --no-fund --loglevel=error @gltf-transform/cli >/dev/null
fi
# The AR server stand-in: hosts entries and the local CA Mono trusts.
bash "$(dirname "$0")/ar-hosts.sh"
