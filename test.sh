#!/usr/bin/env bash
# Builds every part and runs the test project under Mono with the xunit console runner.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Backend.sln -nologo -v q
# The stand-ins (stubs/) that the tests reach: certificates, SQL Server, tax authority.
./run.sh --iniciar
trap './run.sh --parar' EXIT
pacotes=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
saida=$(mktemp)
set +e
# Under Mono the first SOAP client made in a second AppDomain (System.Web's HttpRuntime) swaps the
# configuration system there and the test settings vanish; so the runner sits in the run folder with
# the tests' configuration as its own and runs them in its own domain (-noappdomain), one at a
# time, since the document classes keep their fields Shared (-parallel none).
# Emissor's tests open its Form1, so without a display the runner goes under Xvfb.
runner="$pacotes/xunit.runner.console/2.9.3/tools/net48"
tela=()
if [ -z "${DISPLAY:-}" ]; then tela=(xvfb-run -a -s "-screen 0 1280x1024x24"); fi
(cd "$(./run.sh --preparar tests tests/bin/Debug/net48)" && cp "$runner"/xunit.console.exe "$runner"/xunit.runner.*.dll . && cp Testes.dll.config xunit.console.exe.config && "${tela[@]}" mono xunit.console.exe Testes.dll -noappdomain -parallel none) | tee "$saida"
rc=${PIPESTATUS[0]}
set -e
resumo=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$saida" || true)
rm -f "$saida"
if [ -n "$resumo" ]; then
    read -r total erros falhas pulados <<<"$(echo "$resumo" | tr -dc '0-9 ' | tr -s ' ')"
    echo "tests: $((total - falhas - pulados)) passed, $((falhas + erros)) failed, $pulados skipped"
fi
exit "$rc"
