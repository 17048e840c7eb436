#!/usr/bin/env bash
# Installs what a new machine lacks to build, start and test the project (skips what is there).
set -euo pipefail
packages=(mono-complete xvfb xauth trayer openssl ca-certificates)
need=()
for pkg in "${packages[@]}"; do
  dpkg -s "$pkg" >/dev/null 2>&1 || need+=("$pkg")
done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
# The AR server stand-in: hosts entries and the local CA Mono trusts.
bash "$(dirname "$0")/ar-hosts.sh"
