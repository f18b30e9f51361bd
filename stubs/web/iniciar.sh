#!/bin/bash
# Publica un servicio web ASMX ya compilado y lo arranca con fastcgi-mono-server4 detrás de nginx (paquetes de Debian).
# Uso: stubs/web/iniciar.sh CARPETA_SRC PUERTO NOMBRE
#   CARPETA_SRC  carpeta src del servicio: sus .asmx, su Web.config y bin/Release/net48/*.dll (ya compilado)
#   PUERTO       nginx escucha en 127.0.0.1:PUERTO; fastcgi-mono-server4 en 127.0.0.1:PUERTO+1000
#   NOMBRE       el sitio se publica en ${WEB_DIR:-/tmp/web}/NOMBRE/sitio (allí quedan también logs y pids)
# A bin/ se copian además los stand-ins del ERP ya compilados (stubs/ERP/*/bin/Release/net48/*.dll).
# Si el sitio ya estaba arrancado, lo detiene antes (detener.sh NOMBRE) y lo vuelve a arrancar.
set -e
[ $# -eq 3 ] || { echo "uso: $0 CARPETA_SRC PUERTO NOMBRE" >&2; exit 2; }
SRC=$(cd "$1" && pwd)
PUERTO=$2
NOMBRE=$3
AQUI=$(cd "$(dirname "$0")" && pwd)
DIR=${WEB_DIR:-/tmp/web}/$NOMBRE

"$AQUI/detener.sh" "$NOMBRE"
rm -rf "$DIR/sitio"
mkdir -p "$DIR/sitio/bin"
cp "$SRC"/*.asmx "$SRC/Web.config" "$DIR/sitio/"
for f in "$AQUI"/../ERP/*/bin/Release/net48/*.dll "$SRC"/bin/Release/net48/*.dll; do cp "$f" "$DIR/sitio/bin/"; done
sed -e "s|@PUERTO@|$PUERTO|; s|@FASTCGI@|$((PUERTO + 1000))|; s|@DIR@|$DIR|g" "$AQUI/nginx.conf" > "$DIR/nginx.conf"

setsid fastcgi-mono-server4 /socket=tcp:127.0.0.1:$((PUERTO + 1000)) /applications=/:"$DIR/sitio" \
    > "$DIR/fastcgi.log" 2>&1 < /dev/null &
echo $! > "$DIR/fastcgi.pid"
nginx -c "$DIR/nginx.conf"

for i in $(seq 90); do
    curl -sf -o /dev/null "http://127.0.0.1:$PUERTO/Documento.asmx" && { echo "$NOMBRE escuchando en http://127.0.0.1:$PUERTO"; exit 0; }
    sleep 1
done
echo "$NOMBRE no contesta en http://127.0.0.1:$PUERTO (ver $DIR/fastcgi.log)" >&2
exit 1
