#!/usr/bin/env bash
# Installs what the build, the programs and the tests need (Debian packages).
set -e
need=""
for p in mono-complete postgresql nginx-light mono-fastcgi-server4 python3; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $need
fi
