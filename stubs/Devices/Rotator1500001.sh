#!/bin/sh
# Runs a command where the stand-in rotator (Rotator1500001.cs) is the only serial port that the system lists.
# The drivers of the "1500001" protocol write their probe to every port that they find, so the command runs in a
# mount namespace of its own, with an empty /dev that holds only the usual nodes and the stand-in's
# pseudo-terminal. A driver takes its port number from the digits of the name that answered, and the Serial
# stand-in opens COMn as /dev/ttyUSB<n-1>; so the pty is linked twice, /dev/ttyUSB0 (-> COM0 -> /dev/ttyUSB-1)
# and /dev/ttyUSB-1 (-> COM1 -> /dev/ttyUSB0): each name leads to the other. Needs root (unshare, mount).
# Usage, from the root: stubs/Devices/Rotator1500001.sh <identity> <command>...
#   e.g. xvfb-run -a stubs/Devices/Rotator1500001.sh QuateBex mono bin/Client.exe ASCOM.QuateBex.Rotator Connected=true
[ -n "$ROTATOR1500001" ] || exec unshare -m env ROTATOR1500001=1 sh "$0" "$@"
identity=$1; shift
. "$(dirname "$0")/PrivateDev.sh"
socat pty,raw,echo=0,link=/dev/ttyUSB0 EXEC:"mono bin/Devices.exe rotator1500001 $identity" &
device=$!
while [ ! -e /dev/ttyUSB0 ]; do sleep 0.1; done
ln -s ttyUSB0 /dev/ttyUSB-1
"$@"
rc=$?
kill $device
exit $rc
