#!/usr/bin/env bash
# Starts the tax-authority (SEFAZ) stand-in in the background: an HTTP proxy on 127.0.0.1:$SEFAZ_PORT
# (8888) for the *.gov.br hosts. Builds it when needed and (re)starts it, so that each run begins
# with nothing received, as the database does; returns once it listens.
set -euo pipefail
pasta=$(cd "$(dirname "$0")" && pwd)
porta=${SEFAZ_PORT:-8888}
certificados=${CERTIFICADOS_PASTA:-$HOME/.local/share/backend-certificados}
estado=${SEFAZ_PASTA:-/tmp/backend-sefaz}
pidfile="$estado/sefaz.pid"

ouvindo() { (exec 3<>"/dev/tcp/127.0.0.1/$porta") 2>/dev/null; }

"$pasta/parar.sh"
mkdir -p "$estado"
if [ ! -s "$certificados/ca.key" ]; then "$pasta/../certificados/instalar.sh"; fi
dll="$pasta/bin/Debug/net10.0/Sefaz.dll"
if [ ! -f "$dll" ] || [ -n "$(find "$pasta" -maxdepth 1 \( -name '*.vb' -o -name '*.vbproj' \) -newer "$dll")" ]; then
    dotnet build "$pasta/Sefaz.vbproj" -nologo -v q >/dev/null
fi
SEFAZ_PORT=$porta setsid nohup dotnet "$dll" "$(cd "$certificados" && pwd)" >"$estado/sefaz.log" 2>&1 < /dev/null &
echo $! >"$pidfile"
for _ in $(seq 1 100); do
    if ouvindo; then exit 0; fi
    if ! kill -0 "$(cat "$pidfile")" 2>/dev/null; then cat "$estado/sefaz.log" >&2; exit 1; fi
    sleep 0.2
done
echo "SEFAZ stand-in did not start on port $porta" >&2
exit 1
