#!/bin/sh
# Starts the RADIUS stand-in (freeradius with radiusd.conf and users from this folder) on 127.0.0.1:1812,
# logging to run/freeradius.log, pid in run/freeradius.pid. "start.sh stop" stops it.
here=$(cd "$(dirname "$0")" && pwd)
run="$here/../../run"
mkdir -p "$run"
if [ -f "$run/freeradius.pid" ]; then kill "$(cat "$run/freeradius.pid")" 2>/dev/null; rm -f "$run/freeradius.pid"; sleep 0.5; fi
[ "$1" = stop ] && exit 0
RADDB="$here" freeradius -d "$here" -f -l stdout > "$run/freeradius.log" 2>&1 &
echo $! > "$run/freeradius.pid"
for i in 1 2 3 4 5 6 7 8 9 10; do grep -q Ready "$run/freeradius.log" && exit 0; sleep 0.5; done
echo "freeradius did not start, see run/freeradius.log" >&2; exit 1
