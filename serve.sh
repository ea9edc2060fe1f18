#!/usr/bin/env bash
# Serves src/ on http://127.0.0.1:8080: fastcgi-mono-server4 behind nginx. Stopping it stops both.
cd "$(dirname "$0")"
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 & fcgi=$!
nginx -p "$PWD/" -c nginx.conf & web=$!
trap 'kill $fcgi $web 2>/dev/null' EXIT
trap 'exit 143' INT TERM
wait -n
