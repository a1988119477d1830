#!/usr/bin/env bash
# Compila todo el sistema y corre todas las pruebas bajo Mono.
# Termina con la línea "N passed, N failed" y sale con error si alguna prueba falla.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Sistema.slnx -c Release -nologo -v quiet -clp:NoSummary
paquetes=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: *//')
runner="$paquetes/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
resultados=$(mktemp -d)
caidas=0
for prueba in */tests/bin/Release/net48/*.Tests.dll; do
    mono "$runner" "$prueba" -parallel none -noshadow -xml "$resultados/$(basename "$prueba").xml" || true
    # Un ensamblado cuyo runner se cayó sin resultados cuenta como fallado.
    [ -s "$resultados/$(basename "$prueba").xml" ] || caidas=$((caidas + 1))
done
cat "$resultados"/*.xml | grep -o '<assembly [^>]*>' | awk -v caidas="$caidas" '
    { match($0, / passed="[0-9]+"/); p += substr($0, RSTART + 9, RLENGTH - 10)
      match($0, / failed="[0-9]+"/); f += substr($0, RSTART + 9, RLENGTH - 10)
      match($0, / errors="[0-9]+"/); f += substr($0, RSTART + 9, RLENGTH - 10) }
    END { f += caidas; printf "%d passed, %d failed\n", p, f; exit (f > 0 || p == 0) }'
