#!/bin/sh
# Starts the stand-in companion program of the ralvoTix Telescope driver (RalvoTixCompanion.exe, see Program.cs)
# under the process name that the driver looks for, "ralvoTix Remote Control Center": Mono names another process
# after its executable file, so the runtime runs from a copy of that name in bin/.
# Usage, from anywhere: sh stubs/RalvoTixCompanion/start.sh [model] [latitude] [longitude] [elevation m] [time zone minutes] [DST 0|1]
bin=$(cd "$(dirname "$0")/../../bin" && pwd)
runtime="$bin/ralvoTix Remote Control Center"
if [ ! -x "$runtime" ]; then
    cp "$(readlink -f "$(command -v mono)")" "$runtime.$$" && mv "$runtime.$$" "$runtime"
fi
exec "$runtime" "$bin/RalvoTixCompanion.exe" "$@"
