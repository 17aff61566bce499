#!/bin/bash
# Starts the site on 127.0.0.1: nginx in front of mono-fastcgi-server4 (they stand in for IIS), with the
# local SMTP server (python3-aiosmtpd, mail into a Maildir) and the SMS platform stand-in from stubs/.
#   ./start.sh [port] [site dir]     (defaults: 8080, ./web)   Ctrl-C or SIGTERM stops it all.
# Ports: site = port, FastCGI = port+1, SMTP = port+2, SMS platform stand-in (an HTTP proxy) = port+3.
set -e
export LANG=${LANG:-C.UTF-8}
PORT=${1:-8080}
HERE=$(cd "$(dirname "$0")" && pwd)
SITE=$(cd "${2:-$HERE/web}" && pwd)
RUN=/tmp/oa-site-$PORT
rm -rf "$RUN"; mkdir -p "$RUN/logs" "$RUN/tmp" "$SITE/App_Data/maildir/"{cur,new,tmp}
PIDS=()
stop() { kill "${PIDS[@]}" 2>/dev/null; wait 2>/dev/null; exit 0; }
trap stop INT TERM EXIT

/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:$((PORT + 2)) -c aiosmtpd.handlers.Mailbox "$SITE/App_Data/maildir" &
PIDS+=($!)
# Encoding.Default is the ANSI code page of the Chinese Windows the code was written for (936, GBK):
# a GBK locale for the site and the SMS stand-in (contacts' first letters, platform replies).
localedef -i zh_CN -f GBK "$RUN/zh_CN.GBK" 2>/dev/null || true
export LOCPATH="$RUN"
SMS="$HERE/web/bin/SmsPlatforms.exe"
if [ -f "$SMS" ]; then
  LC_CTYPE=zh_CN.GBK mono "$SMS" $((PORT + 3)) "$SITE/App_Data/sms-platforms.txt" &
  PIDS+=($!)
fi

cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
user root;
pid $RUN/nginx.pid;
error_log $RUN/logs/error.log;
daemon off;
events { worker_connections 64; }
http {
  include /etc/nginx/mime.types;
  access_log off;
  client_max_body_size 200m;
  client_body_temp_path $RUN/tmp/body;
  fastcgi_temp_path $RUN/tmp/fastcgi;
  proxy_temp_path $RUN/tmp/proxy;
  uwsgi_temp_path $RUN/tmp/uwsgi;
  scgi_temp_path $RUN/tmp/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    charset utf-8;   # the site answers in UTF-8 (web.config), Mono leaves the charset out
    location = / { return 302 /login.aspx; }
    location ~* ^/(bin|App_Data)/ { deny all; }
    location ~* \.(gif|jpe?g|png|ico|css|js|html?|xml|txt)\$ { }
    location / {
      fastcgi_pass 127.0.0.1:$((PORT + 1));
      include /etc/nginx/fastcgi_params;
      fastcgi_param HTTP_HOST \$http_host;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_read_timeout 600;
    }
  }
}
CONF

# The site process reaches outside hosts (the SMS platforms) through the stand-in, acting as its HTTP proxy.
MONO_IOMAP=all LC_CTYPE=zh_CN.GBK http_proxy=http://127.0.0.1:$((PORT + 3))/ no_proxy=127.0.0.1,localhost \
  fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$((PORT + 1)) /printlog=false \
  > "$RUN/logs/mono.log" 2>&1 &
PIDS+=($!)
nginx -c "$RUN/nginx.conf" -p "$RUN" &
PIDS+=($!)
echo "site on http://127.0.0.1:$PORT/ (logs in $RUN/logs)"
wait
