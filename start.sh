#!/usr/bin/env bash
# Builds the site and starts all it needs on 127.0.0.1: PostgreSQL (with db/schema.sql), the SQL
# Server stand-in (stubs/SqlServerStandIn), and the site on Mono's FastCGI server behind nginx.
# Started again, it stops what it started before. Prints the sign-in and page addresses.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
RUN=${ACTMIXPAY_RUN:-/var/tmp/uiactmixpay}
PG_PORT=54329 TDS_PORT=14330 FCGI_PORT=19000 WEB_PORT=18080
PGBIN=/usr/lib/postgresql/15/bin
export MONO_IOMAP=all
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
wait_port() { for _ in $(seq 120); do (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.5; done; echo "nothing listens on $1" >&2; return 1; }

mkdir -p "$RUN"
chmod 755 "$RUN"
[ "$(id -u)" = 0 ] && chown postgres "$RUN"
for p in standin fcgi; do [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true; done
[ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true

dotnet build src/UIActMixPayWeb.vbproj -nologo -v q
dotnet build stubs/SqlServerStandIn/SqlServerStandIn.vbproj -c Release -nologo -v q

if [ ! -d "$RUN/pgdata" ]; then as_pg "$PGBIN/initdb" -D "$RUN/pgdata" --auth=trust -U postgres -E UTF8 >/dev/null; fi
as_pg "$PGBIN/pg_ctl" -D "$RUN/pgdata" status >/dev/null 2>&1 ||
  as_pg "$PGBIN/pg_ctl" -D "$RUN/pgdata" -l "$RUN/pg.log" -w -o "-p $PG_PORT -k $RUN -c listen_addresses=127.0.0.1" start >/dev/null
PSQL=(env PGOPTIONS=--client-min-messages=warning psql -h 127.0.0.1 -p $PG_PORT -U postgres -v ON_ERROR_STOP=1 -q)
"${PSQL[@]}" -d postgres -tc "SELECT 1 FROM pg_database WHERE datname = 'budget'" | grep -q 1 || "${PSQL[@]}" -d postgres -c "CREATE DATABASE budget"
"${PSQL[@]}" -d budget -f stubs/SqlServerStandIn/setup.sql -f db/schema.sql

nohup dotnet stubs/SqlServerStandIn/bin/Release/net10.0/SqlServerStandIn.dll $TDS_PORT \
  "Host=127.0.0.1;Port=$PG_PORT;Username=postgres;Database=budget" >"$RUN/standin.log" 2>&1 &
echo $! >"$RUN/standin.pid"
# The same site under /acc with SentVisaDataToAccSys=1 and CheckOverBudgetMonth=1, for the rules
# those settings switch on.
rm -rf "$RUN/acc" && mkdir "$RUN/acc"
for f in "$ROOT"/src/*; do [ "${f##*/}" = Web.config ] || ln -s "$f" "$RUN/acc/"; done
sed 's/\(SentVisaDataToAccSys\|CheckOverBudgetMonth\)" value="0"/\1" value="1"/' src/Web.config >"$RUN/acc/Web.config"
nohup fastcgi-mono-server4 /applications=/:"$ROOT/src",/acc:"$RUN/acc" /socket=tcp:127.0.0.1:$FCGI_PORT >"$RUN/fcgi.log" 2>&1 &
echo $! >"$RUN/fcgi.pid"
cat >"$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/nginx-body;
  fastcgi_temp_path $RUN/nginx-fastcgi;
  server {
    listen 127.0.0.1:$WEB_PORT;
    root $ROOT/src;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
wait_port $TDS_PORT
wait_port $FCGI_PORT
nginx -c "$RUN/nginx.conf"
wait_port $WEB_PORT
curl -sf -o /dev/null --max-time 300 "http://127.0.0.1:$WEB_PORT/SignIn.axd"
echo "Sign in:        http://127.0.0.1:$WEB_PORT/SignIn.axd"
echo "Payment page:   http://127.0.0.1:$WEB_PORT/FrmTrlPayForeignV1.aspx?mod=2&acmkidnum=A&acmActKind=1   (mod 1, 2, 3 or 5; acmActKind=1 is travel)"
echo "The same with SentVisaDataToAccSys=1 and CheckOverBudgetMonth=1: http://127.0.0.1:$WEB_PORT/acc/..."
echo "Search dialogs: http://127.0.0.1:$WEB_PORT/FrmSearch.aspx?mod=2   http://127.0.0.1:$WEB_PORT/FrmSearchPay.aspx?mod=2"
