#!/usr/bin/env bash
# Shared by example.sh and test.sh: the example of the library classes (examples/Library) and the
# Zoom stand-in (stubs/Zoom) it calls, on 127.0.0.1:$ZOOM_PORT with the credentials below.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
RUN=${CYLAZA_RUN:-/tmp/cylaza-run}
ZOOM_PORT=${CYLAZA_ZOOM_PORT:-9180}
ZOOM_URL="http://127.0.0.1:$ZOOM_PORT"

# Builds the example (and with it the project's assembly) and the stand-in; points the example's
# ZoomTokenUrl at the stand-in's port.
build_library() {
  dotnet build "$ROOT/examples/Library/Example.vbproj" -nologo -v q -clp:ErrorsOnly
  dotnet build "$ROOT/stubs/Zoom/ZoomStub.vbproj" -nologo -v q -clp:ErrorsOnly -o "$ROOT/stubs/Zoom/bin"
  sed -i "s#http://127\.0\.0\.1:[0-9]*/#$ZOOM_URL/#" "$ROOT/examples/Library/bin/Example.exe.config"
}

start_zoom() {
  mkdir -p "$RUN"
  dotnet "$ROOT/stubs/Zoom/bin/ZoomStub.dll" --port "$ZOOM_PORT" --client-id example-client \
    --client-secret example-secret --account example-account >"$RUN/zoom.log" 2>&1 &
  echo $! > "$RUN/zoom.pid"
  for _ in $(seq 1 30); do
    if curl -s -o /dev/null "$ZOOM_URL/"; then return 0; fi
    sleep 0.5
  done
  echo "the Zoom stand-in did not answer: see $RUN/zoom.log" >&2
  return 1
}

stop_zoom() {
  if [ -f "$RUN/zoom.pid" ]; then kill "$(cat "$RUN/zoom.pid")" 2>/dev/null || true; rm -f "$RUN/zoom.pid"; fi
}
