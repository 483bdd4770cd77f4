#!/bin/sh
# Sets up the machine's stand-in printer: a default CUPS queue, PDF, with Debian's
# printer-driver-cups-pdf, so each print job lands as one PDF in $HOME/PDF.
pgrep -x cupsd >/dev/null || cupsd
until lpstat -r >/dev/null 2>&1; do sleep 1; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -m lsb/usr/cups-pdf/CUPS-PDF_noopt.ppd
lpadmin -d PDF
