#!/usr/bin/env bash
# Stops the tax-authority (SEFAZ) stand-in started by iniciar.sh and waits until it has exited.
set -euo pipefail
pidfile="${SEFAZ_PASTA:-/tmp/backend-sefaz}/sefaz.pid"
if [ -s "$pidfile" ]; then
    pid=$(cat "$pidfile")
    kill "$pid" 2>/dev/null || true
    for _ in $(seq 1 50); do
        if ! kill -0 "$pid" 2>/dev/null; then break; fi
        sleep 0.1
    done
    rm -f "$pidfile"
fi
