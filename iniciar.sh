#!/usr/bin/env bash
# Starts GestorAnalytics 2.0 under Mono with the SQL Server stand-in (stubs/iniciar-banco.sh) running,
# on the display there is or on Xvfb (:98) when there is none.
set -euo pipefail
cd "$(dirname "$0")"
bash instalar-dependencias.sh
bash stubs/iniciar-banco.sh
dotnet build src/GestosAnalytics20.vbproj -nologo -v q
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :98 -screen 0 1366x900x24 >/dev/null 2>&1 &
  export DISPLAY=:98
  sleep 1
fi
export MONO_IOMAP=all
# The program is made for Brazilian offices: Mono takes the culture (dd/MM/yyyy dates, decimal comma) from LANG.
export LANG=pt_BR.UTF-8
exec mono src/bin/Debug/net48/GestosAnalytics20.exe
