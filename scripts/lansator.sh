#!/usr/bin/env bash
# Starts LansaTor as a user would: builds it, starts the stand-ins, runs it from work/, the folder
# that holds its configuracion.ini (the first run asks for the connection).
set -e
cd "$(dirname "$0")/.."
dotnet build 001_LansaTor/src/LansaTor.vbproj -nologo -v q
bash stubs/start.sh
cd work
MONO_IOMAP=all exec mono ../001_LansaTor/src/bin/Debug/net48/LansaTor.exe
