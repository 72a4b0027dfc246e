#!/usr/bin/env bash
# Starts the add-on as the host client does, on a session file of the client stand-in (stubs/SAPbouiCOM/README.md),
# with the ELVATIA service stand-in on a free 127.0.0.1 port; the session gets its address as ${ELVATIA_URL}.
# Usage: stubs/start.sh SESSION [COMPANY_DB]   (no COMPANY_DB: a fresh company database from stubs/seed.sql)
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
session=$(realpath "$1")
export ELVATIA_COMPANY_DB=$(realpath -m "${2:-$(mktemp -u /tmp/elvatia-company-XXXXXX.db)}")
port=$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
export ELVATIA_URL=http://127.0.0.1:$port/ MONO_IOMAP=all
mono "$root/stubs/ELVATIAService/bin/Release/ELVATIAService.exe" "$port" &
service=$!
trap 'kill $service 2>/dev/null || true' EXIT
sleep 1
cd "$root/002_ELVATIAAddOn/src/bin/Release"
xvfb-run -a mono ELVATIAAddOn.exe "$session"
