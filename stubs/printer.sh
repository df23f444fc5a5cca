#!/bin/bash
# Stand-in for the shop's report printers: Debian's CUPS with two cups-pdf queues, "PDF" (the
# default) and "LEDGER". A printed report lands as a PDF file under /var/spool/cups-pdf.
set -e
mkdir -p /run/cups /var/spool/cups-pdf/ANONYMOUS
sed -i 's|^#\?Out .*|Out /var/spool/cups-pdf/${USER}|; s|^#\?AnonDirName .*|AnonDirName /var/spool/cups-pdf/ANONYMOUS|' /etc/cups/cups-pdf.conf
pgrep -x cupsd >/dev/null || /usr/sbin/cupsd
for i in $(seq 1 20); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.5; done
for q in PDF LEDGER; do lpadmin -p $q -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null; done
lpadmin -d PDF
