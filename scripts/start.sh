#!/usr/bin/env bash
# Builds and starts the program: PostgreSQL with the schema (loaded where the database is missing),
# the host on http://127.0.0.1:8080 and the SMTP stand-in on 127.0.0.1:2525 (mail in $RUN/mail),
# kept up until Ctrl-C.
set -eu
. "$(dirname "$0")/host.sh"
trap stop_all EXIT
build
start_db
start_host
start_smtp
echo "serving on http://127.0.0.1:$HTTP_PORT (Ctrl-C stops)"
wait "$(cat "$RUN/fastcgi.pid")"
