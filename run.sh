#!/usr/bin/env bash
# Start command of the programs:
#   ./run.sh TesteComponentes      ./run.sh Emissor [argument]      ./run.sh Exemplo (console)
# It installs the test certificates, starts the stand-ins of stubs/ (SQL Server, tax authority),
# lays out the run folder run/<program>/ and runs the program there under Mono (under Xvfb when
# there is no display); the stand-ins stop when the program ends. Stand-ins that --iniciar started
# serve the program as they are (same database, same documents received) and stay up after it.
# Also: --iniciar / --parar (stand-ins only), --preparar NAME BINDIR (lays out run/NAME, prints it).
set -euo pipefail
raiz=$(cd "$(dirname "$0")" && pwd)
cd "$raiz"
marca="$raiz/run/.iniciados"

iniciar() {
    if [ -x stubs/certificados/instalar.sh ]; then stubs/certificados/instalar.sh; fi
    for s in stubs/*/iniciar.sh; do if [ -x "$s" ]; then "$s"; fi; done
}

parar() {
    cd "$raiz"
    for s in stubs/*/parar.sh; do if [ -x "$s" ]; then "$s" || true; fi; done
    rm -f "$marca"
}

# A program starts the stand-ins afresh and stops them at its end, unless --iniciar left them running.
servicos() {
    if [ -f "$marca" ] && (exec 3<>"/dev/tcp/127.0.0.1/${SQLSERVER_PORT:-14330}") 2>/dev/null &&
        (exec 3<>"/dev/tcp/127.0.0.1/${SEFAZ_PORT:-8888}") 2>/dev/null; then
        return
    fi
    iniciar
    trap parar EXIT
}

# The Windows paths of the code are one literal file name each under Mono: the shipped XSD files
# go into the run folder under those names; the install folder itself is made too, since
# TesteComponentes looks for it before it reads the schemas.
preparar() {
    local pasta="$raiz/run/$1"
    mkdir -p "$pasta" "$pasta/C:\\Program Files\\Valmeno"
    cp -r "$raiz/$2"/. "$pasta"/
    if [ -d "$raiz/schemas" ]; then
        (cd "$raiz/schemas" && find . -type f -name '*.xsd') | while read -r f; do
            local nome=${f#./}
            nome=${nome//\//\\}
            cp "$raiz/schemas/${f#./}" "$pasta/C:\\Program Files\\Valmeno\\$nome"
            cp "$raiz/schemas/${f#./}" "$pasta/C:\\Program Files\\VALMENO\\$nome"
        done
    fi
    echo "$pasta"
}

case "${1:-}" in
    --iniciar) iniciar; mkdir -p run; touch "$marca" ;;
    --parar) parar ;;
    --preparar) preparar "$2" "$3" ;;
    TesteComponentes|Emissor)
        programa=$1
        shift
        case "$programa" in
            TesteComponentes) projeto=003_TesteComponentes/src; export LANG=pt_BR.UTF-8 ;;
            Emissor) projeto=002_Emissor/src ;;
        esac
        dotnet build "$projeto" -nologo -v q
        servicos
        pasta=$(preparar "$programa" "$projeto/bin/Debug/net48")
        cd "$pasta"
        if [ -n "${DISPLAY:-}" ]; then
            mono "$programa.exe" "$@"
        else
            xvfb-run -a -s "-screen 0 1280x1024x24" mono "$programa.exe" "$@"
        fi
        ;;
    Exemplo)
        dotnet build examples/ExemploMDFeNFe -nologo -v q
        servicos
        (cd "$(preparar Exemplo examples/ExemploMDFeNFe/bin/Debug/net48)" && mono ExemploMDFeNFe.exe)
        ;;
    *)
        echo "uso: ./run.sh TesteComponentes | ./run.sh Emissor [argumento] | ./run.sh Exemplo" >&2
        exit 2
        ;;
esac
