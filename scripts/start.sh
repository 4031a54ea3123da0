#!/bin/bash
# Starts the stand-ins (SPF server, and the Q-DAS, DataServer and Pulse broker ones where they are
# built), fastcgi-mono-server4 with the web application (005's project folder) and nginx, all on
# 127.0.0.1 with the ports of scripts/ports.env; builds first where needed, waits until the site
# answers and prints its address. Logs and pid files go to $RUN_DIR (default /tmp/renvatec-web).
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
source "$ROOT/scripts/ports.env"
RUN_DIR=${RUN_DIR:-/tmp/renvatec-web}
SITE="$ROOT/RENVATECSpaControllers/src"
"$ROOT/scripts/stop.sh" >/dev/null 2>&1 || true
mkdir -p "$RUN_DIR/nginx" && chmod 755 "$RUN_DIR"
cd "$ROOT"

grep -q "127.0.0.1:$SPF_PORT\"" "$SITE/Web.config" || { echo "Web.config does not name SPF_PORT $SPF_PORT of scripts/ports.env" >&2; exit 1; }
# Builds a project when its output is missing or older than a source of the repository.
build() {
    if [ ! -f "$2" ] || [ -n "$(find */src stubs -newer "$2" \( -name '*.cs' -o -name '*.vb' -o -name '*proj' -o -name '*.xml' \) -not -path '*/obj/*' -not -path '*/bin/*' -print -quit)" ]; then
        dotnet build -v q -nologo "$1" >"$RUN_DIR/build.log" 2>&1 || { echo "build of $1 failed, see $RUN_DIR/build.log" >&2; return 1; }
        touch "$2"
    fi
}
build RENVATECSpaControllers/src/RENVATECSpaControllers.csproj "$SITE/bin/RENVATECSpaControllers.dll"

# Runs a program in the background in the run folder, keeping its output and pid there.
run() {
    local name=$1; shift
    (cd "$RUN_DIR" && exec "$@" >"$RUN_DIR/$name.log" 2>&1) &
    echo $! >"$RUN_DIR/$name.pid"
}
for standin in SPFServer:$SPF_PORT QDASServer:$QDAS_PORT DataServer:$DATASERVER_PORT PulseBroker:$PULSEBROKER_PORT; do
    name=${standin%%:*}; exe="stubs/$name/bin/Debug/net48/$name.exe"
    if [ -f "stubs/$name/$name.csproj" ]; then
        build "stubs/$name/$name.csproj" "$exe" || [ "$name" != SPFServer ] || exit 1
    fi
    [ -f "$exe" ] && run "$name" mono "$ROOT/$exe" "${standin##*:}" && echo "$name stand-in on http://127.0.0.1:${standin##*:}/"
done

run fastcgi env MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$FASTCGI_PORT /printlog=True
sed -e "s|@RUN_DIR@|$RUN_DIR|g" -e "s|@SITE_DIR@|$SITE|g" -e "s|@WEB_PORT@|$WEB_PORT|g" -e "s|@FASTCGI_PORT@|$FASTCGI_PORT|g" \
    scripts/nginx.conf >"$RUN_DIR/nginx.conf"
nginx -p "$RUN_DIR" -c "$RUN_DIR/nginx.conf" -e "$RUN_DIR/nginx-error.log" >/dev/null 2>>"$RUN_DIR/nginx-error.log" ||
    { echo "nginx did not start, see $RUN_DIR/nginx-error.log" >&2; exit 1; }

URL="http://127.0.0.1:$WEB_PORT/"
for i in $(seq 1 120); do
    if curl -sf -o /dev/null "${URL}api/Breeze/GetRENVATECInitialData"; then
        echo "RENVATEC web application: $URL"
        exit 0
    fi
    sleep 1
done
echo "the web application did not answer at $URL; see $RUN_DIR/fastcgi.log and nginx-error.log" >&2
exit 1
