#!/usr/bin/env bash
# Builds, starts PostgreSQL on a fresh database, the host, the Zoom and SMTP stand-ins, runs the
# tests against them, and stops what it started.
set -eu
. "$(dirname "$0")/host.sh"
. "$(dirname "$0")/library.sh"
trap 'stop_all; stop_zoom' EXIT
stop_all
build
build_library
start_db fresh
start_host
start_zoom
start_smtp
CYLAZA_ZOOM_URL="$ZOOM_URL" CYLAZA_MAIL_DIR="$MAIL_DIR" CYLAZA_URL="http://127.0.0.1:$HTTP_PORT" CYLAZA_DB="Host=127.0.0.1;Port=$PG_PORT;Database=cylaza;Username=postgres" \
  dotnet test "$ROOT/tests/CylazaSysatroRestAPI.Tests.vbproj" -nologo
