#!/usr/bin/env bash
# Shared by start.sh and test.sh: PostgreSQL, the web host (Mono's fastcgi server behind nginx) and
# the SMTP stand-in (stubs/Smtp), each in a run directory of its own under /tmp, on ports of these
# scripts' own.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
RUN=${CYLAZA_RUN:-/tmp/cylaza-run}
PG_PORT=${CYLAZA_PG_PORT:-55432}
FCGI_PORT=${CYLAZA_FCGI_PORT:-9100}
HTTP_PORT=${CYLAZA_HTTP_PORT:-8080}
# src/Web.config's SmtpPort; each mail the stand-in takes is a file in MAIL_DIR.
SMTP_PORT=${CYLAZA_SMTP_PORT:-2525}
MAIL_DIR=$RUN/mail
PG_BIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
export MONO_IOMAP=all

psql_run() { runuser -u postgres -- "$PG_BIN/psql" -h 127.0.0.1 -p $PG_PORT -U postgres -v ON_ERROR_STOP=1 -q "$@"; }

build() {
  dotnet build "$ROOT/src/CylazaSysatroRestAPI.vbproj" -nologo -v q -clp:ErrorsOnly
  dotnet build "$ROOT/stubs/Smtp/SmtpStub.vbproj" -nologo -v q -clp:ErrorsOnly -o "$ROOT/stubs/Smtp/bin"
}

# start_db fresh: a new database with the schema; start_db: the schema only where the database is missing.
start_db() {
  mkdir -p "$RUN" && chmod 755 "$RUN"
  if [ ! -d "$RUN/pg" ]; then
    install -d -o postgres -g postgres "$RUN/pg"
    runuser -u postgres -- "$PG_BIN/initdb" -D "$RUN/pg" -U postgres --auth=trust -E UTF8 >/dev/null
  fi
  runuser -u postgres -- "$PG_BIN/pg_ctl" -D "$RUN/pg" -l "$RUN/pg/server.log" -w \
    -o "-p $PG_PORT -k $RUN/pg -c listen_addresses=127.0.0.1" start >/dev/null
  if [ "${1:-}" = fresh ]; then psql_run -d postgres -c "DROP DATABASE IF EXISTS cylaza"; fi
  if [ -z "$(psql_run -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname = 'cylaza'")" ]; then
    psql_run -d postgres -c "CREATE DATABASE cylaza"
    psql_run -d cylaza -f "$ROOT/db/schema.sql"
  fi
}

# The copied fastcgi server with legacyUnhandledExceptionPolicy, so that the finalizer of a
# half-made OleDbConnection does not end the process.
start_host() {
  mkdir -p "$RUN/nginx/tmp" "$ROOT/src/ErrorLog"
  cp /usr/lib/mono/4.5/fastcgi-mono-server4.exe "$RUN/"
  cat > "$RUN/fastcgi-mono-server4.exe.config" <<XML
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <dllmap dll="fpm_helper" target="libfpm_helper.so"/>
  <runtime><legacyUnhandledExceptionPolicy enabled="1"/></runtime>
</configuration>
XML
  cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events { worker_connections 1024; }
http {
  access_log off;
  # Mono's WCF fails on a POST without a body (an operation without parameters) and then stops
  # serving that service: such a POST comes back here with the JSON body null.
  map \$request_method:\$http_content_length:\$uri \$empty_post { "~*^POST:0?:.*\\.svc/" 1; default 0; }
  client_body_temp_path $RUN/nginx/tmp/body;
  fastcgi_temp_path $RUN/nginx/tmp/fastcgi;
  proxy_temp_path $RUN/nginx/tmp/proxy;
  uwsgi_temp_path $RUN/nginx/tmp/uwsgi;
  scgi_temp_path $RUN/nginx/tmp/scgi;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    # Headers such as txn_id and module_code reach the program.
    underscores_in_headers on;
    root $ROOT/src;
    location / {
      if (\$empty_post) { return 418; }
      error_page 418 = @empty_post;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
    location @empty_post {
      proxy_set_header Content-Type application/json;
      proxy_set_body null;
      proxy_pass http://127.0.0.1:$HTTP_PORT;
    }
  }
}
CONF
  (cd "$RUN" && exec mono "$RUN/fastcgi-mono-server4.exe" /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT \
    >"$RUN/fastcgi.log" 2>&1) &
  echo $! > "$RUN/fastcgi.pid"
  nginx -c "$RUN/nginx.conf" >"$RUN/nginx.log" 2>&1 &
  echo $! > "$RUN/nginx.pid"
  for _ in $(seq 1 120); do
    if curl -sf -o /dev/null "http://127.0.0.1:$HTTP_PORT/Services.asmx"; then
      # Mono can lose a request that comes while another opens the same service: open each one first.
      for svc in $(cd "$ROOT/src" && ls */*.svc); do curl -s -o /dev/null "http://127.0.0.1:$HTTP_PORT/$svc"; done
      return 0
    fi
    sleep 1
  done
  echo "the host did not answer: see $RUN/fastcgi.log" >&2
  return 1
}

start_smtp() {
  mkdir -p "$MAIL_DIR"
  dotnet "$ROOT/stubs/Smtp/bin/SmtpStub.dll" --port "$SMTP_PORT" --folder "$MAIL_DIR" >"$RUN/smtp.log" 2>&1 &
  echo $! > "$RUN/smtp.pid"
  for _ in $(seq 1 30); do
    if (exec 3<>"/dev/tcp/127.0.0.1/$SMTP_PORT") 2>/dev/null; then return 0; fi
    sleep 0.5
  done
  echo "the SMTP stand-in did not answer: see $RUN/smtp.log" >&2
  return 1
}

stop_all() {
  for p in nginx fastcgi smtp; do
    if [ -f "$RUN/$p.pid" ]; then kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true; rm -f "$RUN/$p.pid"; fi
  done
  if [ -d "$RUN/pg" ]; then runuser -u postgres -- "$PG_BIN/pg_ctl" -D "$RUN/pg" -m fast stop >/dev/null 2>&1 || true; fi
}
