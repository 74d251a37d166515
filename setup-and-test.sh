#!/usr/bin/env bash
# Installs what a new Debian machine lacks, builds the solution and runs the tests.
# Safe to run again: it installs only what is missing.
set -euo pipefail
cd "$(dirname "$0")"

missing=""
for package in mono-complete xvfb xauth xdotool sqlite3 python3; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi

# The update server's stand-in answers for updates.example on this machine.
grep -q " updates.example" /etc/hosts || echo "127.0.0.1 updates.example" >> /etc/hosts

dotnet build PridaVia.slnx
MONO_IOMAP=all xvfb-run -a dotnet test PridaVia.slnx --no-build
