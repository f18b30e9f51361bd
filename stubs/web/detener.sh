#!/bin/bash
# Detiene el sitio NOMBRE que arrancó iniciar.sh (su nginx y su fastcgi-mono-server4, por sus pids).
# Uso: stubs/web/detener.sh NOMBRE
DIR=${WEB_DIR:-/tmp/web}/$1
[ -f "$DIR/nginx.pid" ] && kill "$(cat "$DIR/nginx.pid")" 2>/dev/null
[ -f "$DIR/fastcgi.pid" ] && kill "$(cat "$DIR/fastcgi.pid")" 2>/dev/null
rm -f "$DIR/nginx.pid" "$DIR/fastcgi.pid"
sleep 1
exit 0
