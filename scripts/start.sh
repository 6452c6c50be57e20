#!/usr/bin/env bash
# Starts everything the site needs: PostgreSQL and the SQL Server stand-in (with db/ applied on a
# fresh database), then the site under mono-fastcgi-server4 behind nginx. Prints the URL.
# Settings: SITE_PORT (8080), FCGI_PORT (9000); SQL Server's stand-in listens on 1433.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
SITE_PORT=${SITE_PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
RUN=/tmp/uicashweb
mkdir -p "$RUN" /tmp/uicashweb-mail
export MONO_IOMAP=all

dotnet build "$ROOT/src/UICashWeb.vbproj" -nologo -v q
bash "$ROOT/stubs/SqlServerStandIn/start.sh"

# stop an earlier site
[ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
[ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
sleep 1

# stand-in pages run inside the site, to share its Session
ln -sfn ../stubs/web "$ROOT/src/stubs"

PATH="$ROOT/stubs/vbnc:$PATH" nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" \
    /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"

sed -e "s#RUN#$RUN#g" -e "s#SITE_PORT#$SITE_PORT#" -e "s#FCGI_PORT#$FCGI_PORT#" \
    -e "s#SITE_ROOT#$ROOT/src#" "$ROOT/scripts/nginx.conf" > "$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf"

URL="http://127.0.0.1:$SITE_PORT/"
for i in $(seq 1 120); do
    curl -s -o /dev/null "${URL}stubs/SignIn.aspx" && break
    sleep 1
done
echo "Site: ${URL}FrmCashReceive.aspx?MenuID=1 (sign-in: ${URL}stubs/SignIn.aspx)"
