#!/usr/bin/env bash
# Builds the SBOAddOn example and runs it on examples/session.txt (or the session file given) under Xvfb, on a fresh
# company database. The file dialog (press 13) is answered like a user by xdotool: it types CFL.xml and Return.
# SHOT=<file.png> also saves a screenshot of the open dialog (ImageMagick's import).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build examples/SBOAddOnExample/SBOAddOnExample.vbproj -c Release -v q -nologo >/dev/null
export MONO_IOMAP=all ELVATIA_COMPANY_DB="$(mktemp -u /tmp/sboexample.XXXXXX.db)" SHOT="${SHOT:-}" SESSION="${1:-examples/session.txt}"
xvfb-run -a -s "-screen 0 1024x768x24" bash -c '
  (timeout 60 xdotool search --sync --name "^Open$" >/dev/null && sleep 1 && { [ -z "$SHOT" ] || import -window root "$SHOT"; } &&
   xdotool type CFL.xml && xdotool key Return) &
  mono examples/SBOAddOnExample/bin/Release/SBOAddOnExample.exe "$SESSION"'
rm -f "$ELVATIA_COMPANY_DB"
