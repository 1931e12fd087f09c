#!/usr/bin/env bash
# Builds the example of the library classes and the Zoom stand-in, starts the stand-in, runs the
# example on INPUT (default examples/Library/input.txt, its Zoom addresses set to the stand-in's
# port) and stops the stand-in.
set -eu
. "$(dirname "$0")/library.sh"
INPUT=${1:-$ROOT/examples/Library/input.txt}
trap stop_zoom EXIT
stop_zoom
build_library
start_zoom
mkdir -p "$RUN"
sed "s#http://127\.0\.0\.1:[0-9]*/#$ZOOM_URL/#" "$INPUT" > "$RUN/example-input.txt"
mono "$ROOT/examples/Library/bin/Example.exe" "$RUN/example-input.txt"
