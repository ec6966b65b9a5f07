#!/usr/bin/env bash
# Builds everything and runs all tests under Xvfb and openbox, with a PDF printer for the print preview.
set -euo pipefail
cd "$(dirname "$0")/.."
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 20); do lpstat -r >/dev/null 2>&1 && break; sleep 0.5; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null
lpoptions -d PDF >/dev/null
export LANG=pt_PT.UTF-8 MONO_IOMAP=all PUBLIC="${PUBLIC:-$(mktemp -d)}"
# A window manager makes the windows active as on a desktop; SendKeys goes to the active window.
xvfb-run -a -s "-screen 0 1280x1024x24" sh -c 'openbox >/dev/null 2>&1 & sleep 1; dotnet test Sepa.slnx "$@"' sh "$@"
