#!/usr/bin/env bash
# Builds and starts the program: PostgreSQL with the schema (loaded where the database is missing)
# and the host on http://127.0.0.1:8080, kept up until Ctrl-C.
set -eu
. "$(dirname "$0")/host.sh"
trap stop_all EXIT
build
start_db
start_host
echo "serving on http://127.0.0.1:$HTTP_PORT (Ctrl-C stops)"
wait "$(cat "$RUN/fastcgi.pid")"
