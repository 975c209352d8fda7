#!/bin/sh
# Runs a command where the stand-in mount (Dorrovan.cs) is the only serial port that the system lists, as COM1
# (/dev/ttyUSB0). The Dorrovan driver's port search (its setup dialog, or connecting with no port set) writes its
# probe to every port that it finds, so the command runs in a mount namespace of its own, with an empty /dev that
# holds only the usual nodes and the stand-in's pseudo-terminal. Needs root (unshare, mount).
# Usage, from the root: stubs/Devices/Dorrovan.sh "<stand-in arguments>" <command>...
#   e.g. xvfb-run -a stubs/Devices/Dorrovan.sh "5.28 23" mono bin/Client.exe ASCOM.Dorrovan.Telescope SetupDialog
[ -n "$DORROVAN_DEV" ] || exec unshare -m env DORROVAN_DEV=1 sh "$0" "$@"
args=$1; shift
. "$(dirname "$0")/PrivateDev.sh"
socat pty,raw,echo=0,link=/dev/ttyUSB0 EXEC:"mono bin/Devices.exe dorrovan${args:+ $args}" &
device=$!
while [ ! -e /dev/ttyUSB0 ]; do sleep 0.1; done
"$@"
rc=$?
kill $device
exit $rc
