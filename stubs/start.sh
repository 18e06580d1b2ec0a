#!/bin/bash
# Starts Update.exe under Mono with the stand-ins from stubs/: the main program laid beside it,
# and the update server on 127.0.0.1:8080 serving stubs/UpdateServer/site, reached through
# http_proxy. Arguments are handed to Update.exe as the suite's programs pass them, for example
# startAUTO;Calvara Registry Fix;CheckComp
set -e
cd "$(dirname "$0")/.."
dotnet build src/WindowsApplication1.vbproj
dotnet build stubs/MainProgram/MainProgram.vbproj
dotnet build stubs/UpdateServer/UpdateServer.vbproj
mono stubs/UpdateServer/bin/Debug/net48/UpdateServer.exe 8080 stubs/UpdateServer/site &
trap "kill $!" EXIT
out=src/bin/Debug/net48
cp stubs/MainProgram/bin/Debug/net48/"Calvara Registry Fix.exe" $out/
cd $out
run() { if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a "$@"; fi; }
# Unquoted, so that Update.exe's command line is the arguments joined by spaces, as on Windows.
MONO_IOMAP=all http_proxy=http://127.0.0.1:8080/ run mono Update.exe $*
