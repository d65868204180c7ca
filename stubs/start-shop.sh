#!/usr/bin/env bash
# Starts the example shop (004_MilaTiaMerchandiseVend/example) with its stand-ins, all on
# 127.0.0.1: builds the site's code and the controls into the site's bin, makes the database
# App_Data/MerchandiseVend.db from the shipped schema if there is none, starts the DNS stand-in
# (dnsmasq: MX and A records for shop.test), the PayPal stand-in (paypal/paypal.py),
# mono-fastcgi-server4 (in a mount namespace whose /etc/resolv.conf names the DNS stand-in) and
# nginx, then prints the shop's address. Ctrl-C or SIGTERM ends everything it started.
# Needs root (unshare, mount, DNS port 53). Logs, nginx's config, pid and temp files: $RUN.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
SITE=$ROOT/004_MilaTiaMerchandiseVend/example
RUN=${SHOP_RUN:-/tmp/milatia-shop}
SHOP_PORT=8640 FCGI_PORT=8641 PAYPAL_PORT=8642
export MONO_IOMAP=all
mkdir -p "$RUN" "$SITE/App_Data" "$SITE/Uploads"

dotnet build "$SITE/MilaTiaShopExample.vbproj" -nologo -v q >"$RUN/build.log" || { cat "$RUN/build.log"; exit 1; }
[ -f "$SITE/App_Data/MerchandiseVend.db" ] ||
  sqlite3 "$SITE/App_Data/MerchandiseVend.db" <"$ROOT/004_MilaTiaMerchandiseVend/src/MerchandiseVend.sql"

pids=()
stop() { trap - EXIT; kill "${pids[@]}" 2>/dev/null || true; wait; }
trap stop EXIT
trap 'exit 0' INT TERM

dnsmasq --keep-in-foreground --conf-file=/dev/null --no-resolv --no-hosts --pid-file="$RUN/dnsmasq.pid" \
  --listen-address=127.0.0.1 --bind-interfaces --mx-host=shop.test,mail.shop.test,10 \
  --host-record=shop.test,127.0.0.1 --host-record=mail.shop.test,127.0.0.1 --log-facility="$RUN/dnsmasq.log" &
pids+=($!)
python3 "$ROOT/stubs/paypal/paypal.py" $PAYPAL_PORT >"$RUN/paypal.log" 2>&1 &
pids+=($!)
unshare -m sh -c 'mount --bind "$0" /etc/resolv.conf && exec "$@"' "$ROOT/stubs/dns/resolv.conf" \
  fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=tcp:127.0.0.1:$FCGI_PORT >"$RUN/fastcgi.log" 2>&1 &
pids+=($!)
cat >"$RUN/nginx.conf" <<EOF
daemon off;
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
  access_log $RUN/nginx-access.log;
  client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy; uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
  client_max_body_size 16m;
  server {
    listen 127.0.0.1:$SHOP_PORT;
    root $SITE;
    location / {
      index Default.aspx;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
EOF
nginx -e "$RUN/nginx-error.log" -p "$RUN" -c "$RUN/nginx.conf" &
pids+=($!)

# The first request compiles the pages; the shop is up once the shop front answers.
for i in $(seq 120); do
  curl -sf -o /dev/null "http://127.0.0.1:$SHOP_PORT/Default.aspx" && break
  for p in "${pids[@]}"; do kill -0 "$p" 2>/dev/null || { echo "a stand-in or server ended; see $RUN" >&2; exit 1; }; done
  [ "$i" = 120 ] && { echo "the shop did not answer; see $RUN" >&2; exit 1; }
  sleep 1
done
echo "The shop: http://127.0.0.1:$SHOP_PORT/"
wait -n
