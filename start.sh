#!/usr/bin/env bash
# Starts the built site: mono-fastcgi-server4 (on 127.0.0.1:$FASTCGI_PORT, $PORT + 1 by default)
# behind nginx on 127.0.0.1:$PORT (8080 by default).
# WEBROOT (src/ by default) is the web root. Stopping this script stops both servers.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-$((PORT + 1))}
WEBROOT=$(cd "${WEBROOT:-$here/src}" && pwd)
run=$(mktemp -d)
pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$run"; }
trap stop EXIT
trap 'exit 0' INT TERM

# the stand-in for the messaging server keeps its state here
if [ ! -f "$WEBROOT/App_Data/OMServer.xml" ]; then
    mkdir -p "$WEBROOT/App_Data"
    cp "$here/stubs/OM/OMServer.xml" "$WEBROOT/App_Data/OMServer.xml"
fi

sed -e "s|@RUN@|$run|g" -e "s|@PORT@|$PORT|g" -e "s|@FASTCGI_PORT@|$FASTCGI_PORT|g" -e "s|@WEBROOT@|$WEBROOT|g" "$here/nginx.conf" > "$run/nginx.conf"
fastcgi-mono-server4 /applications=/:"$WEBROOT" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" > "$run/fastcgi.log" 2>&1 &
pids+=($!)
nginx -p "$run" -c "$run/nginx.conf" -e "$run/nginx-error.log" &
pids+=($!)

# the first request starts the application, whose start makes the plug-in's App_Data; then the schema goes in
url="http://127.0.0.1:$PORT/LiveSupport"
for _ in $(seq 120); do
    curl -sf -o /dev/null "$url/Admin.aspx" && break
    sleep 1
done
sqlite3 "$WEBROOT/LiveSupport/App_Data/LiveSupport.db" < "$here/src/LiveSupport/App_Data/LiveSupport.sql"

echo "admin:   $url/Admin.aspx"
echo "visitor: $url/Default.aspx"
echo "ready"
wait
