#!/usr/bin/env bash
# Sets up this machine for the helpers and their stand-ins: installs the Debian packages, starts
# cupsd, adds the CUPS printers the helpers print on (all on cups-pdf) and builds the native
# replacements (winspool.drv, PSDirect.dll) into stubs/native/build. Safe to run again.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"

packages="mono-runtime mono-devel libmono-system-windows-forms4.0-cil libgdiplus xvfb xauth
  cups cups-bsd cups-client printer-driver-cups-pdf ghostscript libcups2-dev gcc make"
missing=""
for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi

# cupsd, started once; the printers: HelperPDF (the default) and HelperPDF2 on cups-pdf's
# PostScript driver, HelperRaw a raw queue (not PostScript) on the same backend.
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  (cupsd || /usr/sbin/cupsd) 2>/dev/null || true
  for i in $(seq 1 30); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 1; done
fi
ppd=/usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -p HelperPDF -E -v cups-pdf:/ -P "$ppd"
lpadmin -p HelperPDF2 -E -v cups-pdf:/ -P "$ppd"
lpadmin -p HelperRaw -E -v cups-pdf:/ -m raw 2>/dev/null
lpadmin -d HelperPDF
rm -f /etc/cups/lpoptions ~/.cups/lpoptions

make -s -C "$here/native"
echo "setup: printers $(lpstat -e | tr '\n' ' ')(default: $(lpstat -d | sed 's/.*: //')); native stand-ins in $here/native/build"
