#!/bin/bash
# Starts the stand-in printer (there is no printer here): a CUPS queue "StandIn" that prints to /dev/null,
# described by StandIn.ppd, as the default printer, so System.Drawing.Printing under Mono lists it.
HERE=$(cd "$(dirname "$0")" && pwd)
command -v lpadmin >/dev/null || { echo "stand-in printer: cups is not installed"; exit 1; }
pgrep -x cupsd >/dev/null || /usr/sbin/cupsd || exit 1
for i in $(seq 50); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.2; done
lpadmin -p StandIn -E -v file:///dev/null -P "$HERE/StandIn.ppd" && lpadmin -d StandIn
