#!/bin/sh
# Printer stand-in (a device, not rebuilt): starts cupsd when it isn't running and makes a
# cups-pdf queue the default printer, so printing writes a PDF (cups-pdf's output folder).
set -e
pgrep -x cupsd >/dev/null || cupsd
lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
