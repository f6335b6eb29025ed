#!/bin/sh
# STAND-IN setup for the printer driver: copies the sample printers into the folder named by
# BLACKICE_PRINTERS, starts cupsd when none runs and adds one CUPS queue per sample printer plus
# one ordinary queue, so that PrinterSettings.InstalledPrinters lists them.
set -e
here=$(cd "$(dirname "$0")" && pwd)
: "${BLACKICE_PRINTERS:?set BLACKICE_PRINTERS to the printer folder}"
mkdir -p "$BLACKICE_PRINTERS"
cp "$here"/printers/* "$BLACKICE_PRINTERS"/
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
    cupsd
    for i in 1 2 3 4 5 6 7 8 9 10; do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 1; done
fi
for name in $(cd "$here/printers" && ls *.ini | sed 's/\.ini$//') Office_Printer; do
    lpadmin -p "$name" -E -v "ipp://localhost/printers/$name"
done
