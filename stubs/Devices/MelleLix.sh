#!/bin/sh
# Runs a command where the stand-in focuser (MelleLix.cs) is the only serial port that the system lists.
# The MelleLix setup dialog writes its probe to every port that it finds, so the command runs in a mount namespace
# of its own, with an empty /dev that holds only the usual nodes and the stand-in's pseudo-terminal, /dev/ttyUSB77
# (COM78). Needs root (unshare, mount).
# Usage, from the root: stubs/Devices/MelleLix.sh <degrees C> <command>...
#   e.g. xvfb-run -a stubs/Devices/MelleLix.sh -2.15 mono bin/Client.exe ASCOM.MelleLix.Focuser SetupDialog
[ -n "$MELLELIX" ] || exec unshare -m env MELLELIX=1 sh "$0" "$@"
temperature=$1; shift
. "$(dirname "$0")/PrivateDev.sh"
socat pty,raw,echo=0,link=/dev/ttyUSB77 EXEC:"mono bin/Devices.exe mellelix $temperature" &
device=$!
while [ ! -e /dev/ttyUSB77 ]; do sleep 0.1; done
"$@"
rc=$?
kill $device
exit $rc
