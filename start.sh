#!/usr/bin/env bash
# Builds DocView, assembles $BUILD/site (default build/site) and serves it with fastcgi-mono-server4
# behind nginx, both on 127.0.0.1: http://localhost:$PORT/ (PORT default 8080).
#   ./start.sh               start; Ctrl-C stops
#   ./start.sh --background  start and return
#   ./start.sh --stop        stop what --background started
set -euo pipefail
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-$((PORT + 1000))}
BUILD=$(mkdir -p "${BUILD:-build}" && cd "${BUILD:-build}" && pwd)
SITE=$BUILD/site RUN=$BUILD/run

stop() {
  for name in nginx fastcgi; do
    if [ -f "$RUN/$name.pid" ]; then kill "$(cat "$RUN/$name.pid")" 2>/dev/null || true; rm -f "$RUN/$name.pid"; fi
  done
}
if [ "${1:-}" = --stop ]; then stop; exit 0; fi
stop

dotnet build src/WelnovelDNNModulesDMXDocView.vbproj -c Release -nologo -v q
mkdir -p "$SITE/bin" "$SITE/App_Data/Mail" "$RUN/tmp"
cp -r stubs/site/. "$SITE/"
rm -f "$SITE/schema.sql" "$SITE/sample.sql" "$SITE/nginx.conf"
sed -e "s|@PORT@|$PORT|g" -e "s|@SITE@|$SITE|g" stubs/site/web.config > "$SITE/web.config"
MODULE=$SITE/DesktopModules/Welnovel/DMX/Addons/DocView
mkdir -p "$MODULE"
(cd src && find . \( -name '*.ascx' -o -name '*.aspx' -o -name '*.resx' -o -name '*.js' \) -not -path './bin/*' -not -path './obj/*' -exec cp --parents {} "$MODULE/" \;)
cp src/bin/Release/net48/*.dll "$SITE/bin/"
if [ ! -f "$SITE/App_Data/site.db" ]; then
  cat stubs/site/schema.sql stubs/site/sample.sql | sqlite3 "$SITE/App_Data/site.db"
fi
sed -e "s|@RUN@|$RUN|g" -e "s|@PORT@|$PORT|g" -e "s|@FCGI_PORT@|$FCGI_PORT|g" stubs/site/nginx.conf > "$RUN/nginx.conf"

MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$SITE/" /socket=tcp:127.0.0.1:$FCGI_PORT /printlog=false > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -e "$RUN/nginx-error.log" -p "$RUN" -c "$RUN/nginx.conf"
URL="http://localhost:$PORT/Default.aspx?tabid=1"
for _ in $(seq 1 120); do
  curl -sf -o /dev/null -m 60 "$URL" && break
  sleep 1
done
echo "DocView: $URL"
if [ "${1:-}" = --background ]; then exit 0; fi
trap 'stop; exit 0' INT TERM
wait
