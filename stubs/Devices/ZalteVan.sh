#!/bin/sh
# Runs a command where the stand-in cover (ZalteVan.cs) is the only serial port that the system lists. The driver's
# auto connect writes its probe to every port that it finds, so the command runs in a mount namespace of its own,
# with an empty /dev that holds only the usual nodes and the stand-in's pseudo-terminal. The driver takes its port
# number from the digits of the name that answered, and the Serial stand-in opens COMn as /dev/ttyUSB<n-1>; so the
# pty is linked twice, /dev/ttyUSB0 (-> COM0 -> /dev/ttyUSB-1) and /dev/ttyUSB-1 (-> COM1 -> /dev/ttyUSB0): each
# name leads to the other. Needs root (unshare, mount).
# Usage, from the root: stubs/Devices/ZalteVan.sh "<stand-in arguments>" <command>...
#   e.g. xvfb-run -a stubs/Devices/ZalteVan.sh "ZalteVan 20240315 0 110 12.4" mono bin/Client.exe ASCOM.ZalteVan.CoverCalibrator Connected=true
[ -n "$ZALTEVAN_DEV" ] || exec unshare -m env ZALTEVAN_DEV=1 sh "$0" "$@"
device=$1; shift
. "$(dirname "$0")/PrivateDev.sh"
socat pty,raw,echo=0,link=/dev/ttyUSB0 EXEC:"mono bin/Devices.exe zaltevan $device" &
pid=$!
while [ ! -e /dev/ttyUSB0 ]; do sleep 0.1; done
ln -s ttyUSB0 /dev/ttyUSB-1
"$@"
rc=$?
kill $pid
exit $rc
