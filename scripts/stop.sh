#!/bin/bash
# Stops what scripts/start.sh started (nginx, fastcgi-mono-server4 and the stand-ins), by the pid
# files in $RUN_DIR (default /tmp/renvatec-web).
RUN_DIR=${RUN_DIR:-/tmp/renvatec-web}
for f in nginx fastcgi SPFServer QDASServer DataServer PulseBroker; do
    pidfile="$RUN_DIR/$f.pid"
    [ -f "$pidfile" ] || continue
    pid=$(cat "$pidfile")
    [ -n "$pid" ] && kill "$pid" 2>/dev/null && echo "stopped $f ($pid)"
    rm -f "$pidfile"
done
exit 0
