#!/usr/bin/env bash
# The project's test command: installs what is missing, builds, starts the stand-ins of stubs/,
# runs the xunit tests under mono inside Xvfb, and prints "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
faltan=""
for p in mono-complete xvfb xauth; do dpkg -s "$p" >/dev/null 2>&1 || faltan="$faltan $p"; done
if [ -n "$faltan" ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $faltan || exit 1
fi
dotnet build stubs/StandIns.vbproj -nologo -v q || exit 1
dotnet build tests/LansaTor.Tests/LansaTor.Tests.vbproj -nologo -v q || exit 1

trabajo=$(mktemp -d)
mono stubs/bin/Debug/net48/StandIns.exe --sql-port 14330 --sql-data "$trabajo/sql" \
  --web-port 18080 --web-data "$trabajo/web" \
  --catalog "tPrincipal*=stubs/saint.sql;001_LansaTor/sql/RalbeNia.sql" \
  --catalog "tSucursal*=stubs/saint.sql;002_ValdeRel/sql/DsDash.sql" > "$trabajo/standins.log" 2>&1 &
standins=$!
trap 'kill $standins 2>/dev/null' EXIT
for i in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/18080) 2>/dev/null && break
  sleep 0.2
done

runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export STANDIN_WEB_DATA="$trabajo/web" MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" tests/LansaTor.Tests/bin/Debug/net48/LansaTor.Tests.dll \
  -parallel none -noshadow "$@" | tee "$trabajo/salida.txt"
estado=${PIPESTATUS[0]}

resumen=$(grep -Eo 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$trabajo/salida.txt" | tail -1)
read -r total errores fallidos omitidos < <(echo "$resumen" | grep -Eo '[0-9]+' | tr '\n' ' ')
total=${total:-0}; errores=${errores:-1}; fallidos=${fallidos:-0}; omitidos=${omitidos:-0}
echo "$((total - errores - fallidos - omitidos)) passed, $((errores + fallidos)) failed"
[ "$estado" -eq 0 ] && [ $((errores + fallidos)) -eq 0 ] && [ "$total" -gt 0 ]
