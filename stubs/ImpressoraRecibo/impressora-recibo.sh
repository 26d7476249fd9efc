#!/bin/sh
# Stand-in for the receipt printer installed in Windows: a CUPS queue (default name Recibo) on this
# machine whose device is cups-pdf, so each printed page lands as a PDF in the printing user's
# ~/PDF (Debian cups-pdf: "Out ${HOME}/PDF"). Starts cupsd when it is not running.
# Uso: impressora-recibo.sh [nome]   (needs cups-daemon, cups-client, printer-driver-cups-pdf)
set -e
NOME=${1:-Recibo}
if ! lpstat -r 2>/dev/null | grep -q "scheduler is running"; then
    cupsd
    i=0
    while ! lpstat -r 2>/dev/null | grep -q "scheduler is running" && [ $i -lt 50 ]; do sleep 0.1; i=$((i+1)); done
fi
lpstat -p "$NOME" >/dev/null 2>&1 || lpadmin -p "$NOME" -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_noopt.ppd 2>/dev/null
echo "$HOME/PDF"
