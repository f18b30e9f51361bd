#!/bin/bash
# Compila las tres partes, los stand-ins y las pruebas; arranca lo que las pruebas usan
# (SQL Server stand-in, Xvfb + openbox, nginx + fastcgi-mono-server4) y corre todas las pruebas.
# Termina con la linea "N passed, N failed"; sale distinto de cero si algo falla.
set -u
cd "$(dirname "$0")/.."
RAIZ=$PWD
export MONO_IOMAP=all
TMP=$(mktemp -d /tmp/pruebas.XXXXXX)
PIDS=()
terminar() { for p in "${PIDS[@]}"; do kill "$p" 2>/dev/null; done; }
trap terminar EXIT

compilar() { dotnet build "$1" -c Release -nologo -v q -clp:ErrorsOnly || { echo "FALLO LA COMPILACION: $1"; exit 1; }; }
compilar stubs/SqlServer
compilar DescargaPro
compilar tests/DescargaPro.Tests
compilar stubs/ERP/ComponentesPRO
compilar stubs/ERP/Cargar
compilar WsAppMobile
compilar tests/WsAppMobile.Tests
compilar WebServiceSelreRio
compilar tests/WebServiceSelreRio.Tests

# SQL Server stand-in propio de las pruebas
export SQLSTUB_PUERTO=14330 SQLSTUB_DATOS=$TMP/datos
printf '{"Puerto":%s,"Datos":"%s","Usuario":"sa","Password":"Prueba.2024"}\n' "$SQLSTUB_PUERTO" "$SQLSTUB_DATOS" > "$TMP/sqlserver.json"
dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll "$TMP/sqlserver.json" > "$TMP/sqlserver.log" 2>&1 &
PIDS+=($!)
for i in $(seq 1 60); do grep -q escuchando "$TMP/sqlserver.log" && break; sleep 0.5; done

# Escritorio: Xvfb y un administrador de ventanas
export DISPLAY=:97
Xvfb $DISPLAY -screen 0 1024x768x24 -nolisten tcp > "$TMP/xvfb.log" 2>&1 &
PIDS+=($!)
sleep 1
openbox > "$TMP/openbox.log" 2>&1 &
PIDS+=($!)
sleep 1

# Servicios web bajo nginx + fastcgi-mono-server4, contra el SQL stand-in de las pruebas
export WEB_DIR=$TMP/web
cp -r WsAppMobile "$TMP/movil"
cp -r WebServiceSelreRio "$TMP/selrerio"
sed -i "s/127.0.0.1,1433\"/127.0.0.1,$SQLSTUB_PUERTO\"/" "$TMP/selrerio/Web.config"
trap 'stubs/web/detener.sh movil; stubs/web/detener.sh selrerio; terminar' EXIT
stubs/web/iniciar.sh "$TMP/movil" 8181 movil || exit 1
stubs/web/iniciar.sh "$TMP/selrerio" 8182 selrerio || exit 1
export WSAPPMOBILE_URL=http://127.0.0.1:8181 SELRERIO_URL=http://127.0.0.1:8182

# Una impresora virtual de CUPS para GetImpresoras
pgrep -x cupsd > /dev/null || /usr/sbin/cupsd
sleep 1
lpadmin -p Virtual -E -v file:///dev/null

XUNIT=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
PASARON=0; FALLARON=0
probar() {
    local salida="$TMP/$(basename "$1").txt"
    mono "$XUNIT" "$1" -nologo -noshadow | tee "$salida"
    local linea=$(grep -E "Total: [0-9]+" "$salida" | tail -1)
    local total=$(echo "$linea" | sed -E 's/.*Total: ([0-9]+).*/\1/')
    local fallas=$(echo "$linea" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
    local errores=$(echo "$linea" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
    if [ -z "$linea" ]; then FALLARON=$((FALLARON+1)); return; fi
    PASARON=$((PASARON + total - fallas)); FALLARON=$((FALLARON + fallas + errores))
}
probar tests/DescargaPro.Tests/bin/Release/net48/DescargaPro.Tests.dll
probar tests/WsAppMobile.Tests/bin/Release/net48/WsAppMobile.Tests.dll
probar tests/WebServiceSelreRio.Tests/bin/Release/net48/WebServiceSelreRio.Tests.dll

echo "$PASARON passed, $FALLARON failed"
[ "$FALLARON" -eq 0 ] && [ "$PASARON" -gt 0 ]
