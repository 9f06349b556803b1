#!/usr/bin/env bash
# Starts Sauvegarde pro under Mono with the stand-ins of stubs/: run as root (the drives are mounted).
set -e
cd "$(dirname "$0")"
stubs/drives up
exe=src/bin/Debug/net48/Sauvegardepro.exe
[ -f "$exe" ] || dotnet build src/Sauvegardepro.vbproj
export PATH="$PWD/stubs:$PATH" MONO_IOMAP=all
exec mono "$exe"
