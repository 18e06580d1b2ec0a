#!/bin/bash
# Starts Update.exe under Mono with the stand-ins from stubs/ laid beside it. Arguments are
# handed to Update.exe (for example "startAUTO;Calvara Registry Fix;CheckComp").
set -e
cd "$(dirname "$0")/.."
dotnet build src/WindowsApplication1.vbproj
dotnet build stubs/MainProgram/MainProgram.vbproj
out=src/bin/Debug/net48
cp stubs/MainProgram/bin/Debug/net48/"Calvara Registry Fix.exe" $out/
cd $out
run() { if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a "$@"; fi; }
MONO_IOMAP=all http_proxy=http://127.0.0.1:8080/ run mono Update.exe "$@"
