#!/usr/bin/env bash
# Stand-in for the update server (updates.example): serves registrations/Docs/ over HTTP on port 80
# of this machine with Python's http.server, holding the sample update as PayrollUpdate.exe. The
# README's install step maps updates.example to 127.0.0.1. Run it after the build; it runs until
# stopped.
#   serve.sh [folder to serve from]
set -euo pipefail
root="${1:-/tmp/update-server}"
mkdir -p "$root/registrations/Docs"
cp "$(dirname "$0")/SampleUpdate/bin/Debug/net48/SampleUpdate.exe" "$root/registrations/Docs/PayrollUpdate.exe"
exec python3 -m http.server 80 --bind 127.0.0.1 --directory "$root"
