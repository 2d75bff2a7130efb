#!/usr/bin/env bash
# Builds the program and its tests and runs every test under Mono, against the SQL Server stand-in
# (stubs/iniciar-banco.sh) in a database of their own, on the display there is or on Xvfb when there is none.
# Arguments go to the xunit runner (e.g. -method "*InicioTestes*").
set -euo pipefail
cd "$(dirname "$0")/.."
bash instalar-dependencias.sh
bash stubs/iniciar-banco.sh GestorAnalytics20_testes
dotnet build tests/GestosAnalytics20.Tests/GestosAnalytics20.Tests.vbproj -nologo -v q
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1366x900x24 >/dev/null 2>&1 &
  trap 'kill $!' EXIT
  export DISPLAY=:97
  sleep 1
fi
export MONO_IOMAP=all
# The program is made for Brazilian offices: Mono takes the culture (dd/MM/yyyy dates, decimal comma) from LANG.
export LANG=pt_BR.UTF-8
pacotes=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
mono "$pacotes/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  tests/GestosAnalytics20.Tests/bin/Debug/net48/GestosAnalytics20.Tests.dll -noappdomain -parallel none "$@" | tee /tmp/gestor-testes.log || estado=$?
# The closing line in the plain form "N passed, N failed".
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' /tmp/gestor-testes.log |
  awk '{ print "tests: " $1 - $2 - $3 - $4 " passed, " $2 + $3 " failed, " $4 " skipped" }'
exit "${estado:-0}"
