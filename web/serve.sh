#!/usr/bin/env bash
# Serves the web pages at http://127.0.0.1:8080/ (fastcgi-mono-server4 behind nginx): builds, lays out
# the site in web/site/ from the built page libraries and loads the database; web/run/ holds pids, logs
# and temp files. Usage: web/serve.sh [stop]
set -eu
cd "$(dirname "$0")/.."
web=$PWD/web
shopt -s nullglob
for p in nginx fastcgi; do
  [ -f "$web/run/$p.pid" ] || continue
  pid=$(cat "$web/run/$p.pid"); kill "$pid" 2>/dev/null || true
  while kill -0 "$pid" 2>/dev/null; do sleep 0.1; done
  rm -f "$web/run/$p.pid"
done
[ "${1:-}" = stop ] && exit 0

dotnet build Enterprise.sln -nologo -v q
rm -rf "$web/site"
mkdir -p "$web/site/bin" "$web/site/ConfigurationSettings/Data/Default" "$web/run/tmp"
cp "$web/web.config" "$web/site/"
for lib in 002_APQP/src/APQP 004_PMS/src/PMS; do
  src=$(dirname "$lib") name=$(basename "$lib")
  [ -f "$src/bin/Debug/$name.dll" ] || continue
  mkdir -p "$web/site/WebEditor/$name"
  files=("$src"/*.aspx "$src"/*.xml)
  [ ${#files[@]} -eq 0 ] || cp "${files[@]}" "$web/site/WebEditor/$name/"
  [ ! -d "$src/images" ] || cp -r "$src/images" "$web/site/WebEditor/$name/"
  cp "$src"/bin/Debug/*.dll "$web/site/bin/"
done
sets=([0-9][0-9][0-9]_*/ConfigurationSettings/Data/Default/*.config.xml)
[ ${#sets[@]} -eq 0 ] || cp "${sets[@]}" "$web/site/ConfigurationSettings/Data/Default/"
stubs/Pdm/db/load.sh

MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$web/site" /socket=tcp:127.0.0.1:9000 \
  >"$web/run/fastcgi.log" 2>&1 &
echo $! >"$web/run/fastcgi.pid"
nginx -p "$web/" -c "$web/nginx.conf" -e "$web/run/error.log"
for i in $(seq 50); do (echo >/dev/tcp/127.0.0.1/9000) 2>/dev/null && break; sleep 0.2; done
echo "serving http://127.0.0.1:8080/WebEditor/ (stop: web/serve.sh stop)"
