#!/usr/bin/env bash
# Starts talveVio here: builds it and the stand-in for its server (stubs/Server.vb), serves a copy of
# stubs/www on 127.0.0.1, makes the registry key that Windows always has, and runs the program under Mono.
# TALVEVIO_RUN (default /tmp/talveVio) holds the builds, the data folder and the server's folder.
set -e
here=$(cd "$(dirname "$0")" && pwd)
run=${TALVEVIO_RUN:-/tmp/talveVio}
port=${TALVEVIO_PORT:-8047}
dotnet build -nologo -v q "$here/../src/talveVio.vbproj" -o "$run/bin"
dotnet build -nologo -v q "$here/Server.vbproj" -o "$run/server-bin"
mkdir -p "$run/server" && cp -n "$here"/www/* "$run/server/"
mono "$run/server-bin/Server.exe" "$port" "$run/server" &
server=$!
trap 'kill $server' EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
mkdir -p ~/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/run
export MONO_IOMAP=all TALVEVIO_PATH=${TALVEVIO_PATH:-$run/data}
export TALVEVIO_SERVER=http://127.0.0.1:$port TALVEVIO_URI=http://127.0.0.1:$port/svcUpload.asp
if [ -n "$DISPLAY" ]; then mono "$run/bin/talveVio.exe"; else xvfb-run -a mono "$run/bin/talveVio.exe"; fi
