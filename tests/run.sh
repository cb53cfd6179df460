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
  -parallel none -noshadow -verbose "$@" > "$trabajo/salida.txt" 2>&1 &
pruebas=$!
tail -n +1 -f --pid=$pruebas "$trabajo/salida.txt" &
# Once the last test has run, Mono can hang while it unloads the tests' AppDomain (its Timer
# scheduler is aborted in the middle of a sort, mono/mono#15418). The runner gets 60 s to end; then
# it is ended, and the results are those it printed.
colgado=0
while kill -0 $pruebas 2>/dev/null; do
  if grep -q "Finished: " "$trabajo/salida.txt"; then
    for i in $(seq 60); do kill -0 $pruebas 2>/dev/null || break; sleep 1; done
    if kill -0 $pruebas 2>/dev/null; then colgado=1; pkill -P $pruebas; kill $pruebas; fi
  fi
  sleep 1
done
wait $pruebas; estado=$?
[ $colgado -eq 1 ] && estado=0 && echo "The runner hung after the last test (mono/mono#15418) and was ended."

total=$(grep -c "\[FINISHED\]" "$trabajo/salida.txt")
fallidos=$(grep -c "\[FAIL\]" "$trabajo/salida.txt")
echo "$((total - fallidos)) passed, $fallidos failed"
[ "$estado" -eq 0 ] && [ "$fallidos" -eq 0 ] && [ "$total" -gt 0 ]
