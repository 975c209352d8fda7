#!/bin/sh
# Runs a command where the serial ports that the system lists are the stand-in qfoc focuser (Qfoc.cs) as
# /dev/ttyUSB0 and, as /dev/ttyS0, a port on which nothing answers. The setup dialog of ASCOM.qfoc probes the port
# that it selects ("Auto": every port), so the command runs in a mount namespace of its own, with an empty /dev that
# holds only the usual nodes and these two pseudo-terminals. Needs root (unshare, mount).
# Usage, from the root: stubs/Devices/Qfoc.sh <board °C> <outer °C> <command>...
#   e.g. xvfb-run -a stubs/Devices/Qfoc.sh 21.5 8.25 mono bin/Client.exe ASCOM.qfoc.Focuser SetupDialog
[ -n "$QFOC_DEV" ] || exec unshare -m env QFOC_DEV=1 sh "$0" "$@"
board=$1; outer=$2; shift 2
. "$(dirname "$0")/PrivateDev.sh"
socat pty,raw,echo=0,link=/dev/ttyUSB0 EXEC:"mono bin/Devices.exe qfoc $board $outer" &
device=$!
socat pty,raw,echo=0,link=/dev/ttyS0 SYSTEM:"cat >/dev/null" &
silent=$!
while [ ! -e /dev/ttyUSB0 ] || [ ! -e /dev/ttyS0 ]; do sleep 0.1; done
"$@"
rc=$?
kill $device $silent
exit $rc
