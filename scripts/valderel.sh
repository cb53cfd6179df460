#!/usr/bin/env bash
# Starts (start, the default) or stops (stop) the ValdeRel service under mono-service, from work/,
# the folder that holds configuracion.ini (written by LansaTor's first run).
set -e
cd "$(dirname "$0")/.."
case "${1:-start}" in
  start)
    dotnet build 002_ValdeRel/src/ValdeRel.vbproj -nologo -v q
    bash stubs/start.sh
    cd work
    MONO_IOMAP=all mono-service -l:valderel.lock -d:. -m:ValdeRel ../002_ValdeRel/src/bin/Debug/net48/ValdeRel.exe
    ;;
  stop)
    kill "$(cat work/valderel.lock)"
    ;;
esac
