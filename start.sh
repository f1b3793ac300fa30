#!/bin/bash
# Starts the launcher here against the stand-ins of stubs/: bash start.sh [APPDATA_FOLDER]
# (under xvfb-run -a where no display is open). The launcher's %appdata% is APPDATA_FOLDER,
# or a new temporary folder.
set -e
cd "$(dirname "$0")"
appdata_dir=$(realpath -m "${1:-$(mktemp -d)}")
port=${PORT:-18080}
dotnet build -nologo -v q stubs/UpdateServer
dotnet build -nologo -v q src
# Every Windows has the Run key; Mono's registry starts empty.
mkdir -p "$appdata_dir" ~/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/run
mono stubs/UpdateServer/bin/Debug/net48/UpdateServer.exe "$port" 1.0 &
server=$!
trap 'kill $server' EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
echo "appdata=$appdata_dir"
appdata="$appdata_dir" http_proxy="http://127.0.0.1:$port" mono src/bin/Debug/net48/LorleDexjalrero.exe
