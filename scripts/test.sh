#!/usr/bin/env bash
# Builds, starts PostgreSQL on a fresh database and the host, runs the tests against them, and
# stops what it started.
set -eu
. "$(dirname "$0")/host.sh"
trap stop_all EXIT
stop_all
build
start_db fresh
start_host
CYLAZA_URL="http://127.0.0.1:$HTTP_PORT" CYLAZA_DB="Host=127.0.0.1;Port=$PG_PORT;Database=cylaza;Username=postgres" \
  dotnet test "$ROOT/tests/CylazaSysatroRestAPI.Tests.vbproj" -nologo
