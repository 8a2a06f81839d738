#!/bin/sh
# Sets up the stand-in printer for the print tests: Debian's CUPS with its PDF printer, named PDF
# and made the default. A printed page lands as a PDF file in ~/PDF/. Safe to run again.
set -e
if ! command -v cupsd >/dev/null 2>&1 || [ ! -e /usr/lib/cups/backend/cups-pdf ]; then
    export DEBIAN_FRONTEND=noninteractive
    apt-get install -y cups printer-driver-cups-pdf || { apt-get update && apt-get install -y cups printer-driver-cups-pdf; }
fi
# Start the scheduler unless it runs already.
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
    cupsd
    i=0
    while ! lpstat -r 2>/dev/null | grep -q "is running"; do
        i=$((i + 1)); [ $i -gt 50 ] && { echo "cupsd did not start" >&2; exit 1; }
        sleep 0.2
    done
fi
if ! lpstat -p PDF >/dev/null 2>&1; then
    lpadmin -p PDF -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd -E
fi
lpadmin -d PDF
