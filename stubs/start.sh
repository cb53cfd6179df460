#!/usr/bin/env bash
# Starts the stand-ins of stubs/ for the start commands, unless they already run: SQL Server
# stand-in on 127.0.0.1:1433 (catalogs Principal and Sucursal1 made from the table scripts) and
# the web/licence stand-in on http://127.0.0.1:8080/. Their data and log go to work/.
set -e
cd "$(dirname "$0")/.."
mkdir -p work
[ -f stubs/bin/Debug/net48/StandIns.exe ] || dotnet build stubs/StandIns.vbproj -nologo -v q
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  nohup mono stubs/bin/Debug/net48/StandIns.exe --sql-port 1433 --sql-data work/sql --web-port 8080 --web-data work/web \
    --catalog "Principal=stubs/saint.sql;001_LansaTor/sql/RalbeNia.sql;stubs/local-principal.sql" \
    --catalog "Sucursal1=stubs/saint.sql;002_ValdeRel/sql/DsDash.sql;stubs/local-sucursal.sql" \
    > work/standins.log 2>&1 &
  echo $! > work/standins.pid
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
