#!/usr/bin/env bash
# Starts the Utilities Manager as a user would: under Mono with MONO_IOMAP=all, with the folders and 7za.exe
# that the Windows installer would have put in place, the MicroStation stand-in's registry, and the update
# server's stand-in, which the program reaches through http_proxy. Without a display it starts Xvfb and the
# trayer tray host. Settings: UM_RUN (runtime folder), UM_SERVE (the folder the update server serves), UM_PORT.
set -eu
top=$(cd "$(dirname "$0")/.." && pwd)
run=${UM_RUN:-/tmp/utilities-manager}
serve=${UM_SERVE:-$run/server}
port=${UM_PORT:-8080}
prog="/PelreRo Software/Utilities Manager"   # Program Files, Startup and the Start menu are "" under Mono
dotnet build "$top/src" -o "$prog" -nologo -v q
dotnet build "$top/stubs/UpdateServer" -o "$run/bin" -nologo -v q
cp "$top/stubs/7za.exe" "$prog/"
mkdir -p "/usr/share/PelreRo Software" "/Programs/PelreRo Software" "$serve" \
    "$run/workspace/System/Macros" "$run/workspace/System/Vba"
list="$serve/updates.example/devtools/update/status.csv"   # the installer leaves the list of its day
[ -f "/usr/share/PelreRo Software/status.csv" ] || [ ! -f "$list" ] || cp "$list" "/usr/share/PelreRo Software/"
rm -rf "$run/registry"
cp -r "$top/stubs/microstation" "$run/registry"
sed -i "s|@WORKSPACE@|$run/workspace|" "$run"/registry/LocalMachine/software/wow6432node/bentley/microstation/*/values.xml
export MONO_IOMAP=all MONO_REGISTRY_PATH="$run/registry" http_proxy="http://127.0.0.1:$port"
mono "$run/bin/UpdateServer.exe" "$serve" "$port" &
pids=$!
trap 'kill $pids 2>/dev/null' EXIT
if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:77
    Xvfb "$DISPLAY" -screen 0 1024x768x24 &
    pids="$pids $!"
    sleep 2
    trayer --edge bottom --align right --widthtype request &
    pids="$pids $!"
fi
mono "$prog/UtilitiesManager.exe"
