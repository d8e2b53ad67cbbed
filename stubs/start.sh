#!/usr/bin/env bash
# Starts Update.exe here against the stand-ins: builds it and the installer stand-in, serves stubs/server
# (and the installer as Installer.exe) on 127.0.0.1, and starts a process to be updated (sleep).
# Usage: bash stubs/start.sh [port]
set -e
cd "$(dirname "$0")/.."
port=${1:-8765}
dotnet build src/Update.vbproj -nologo -v q
dotnet build stubs/Installer/Installer.vbproj -nologo -v q
www=$(mktemp -d)
cp stubs/server/* stubs/Installer/bin/Debug/net48/Installer.exe "$www"
python3 -m http.server --bind 127.0.0.1 "$port" --directory "$www" >/dev/null 2>&1 & server=$!
sleep 600 & app=$!
trap 'kill $server $app 2>/dev/null' EXIT
sleep 1
url=http://127.0.0.1:$port
cd src/bin/Debug/net48
display=(); [ -n "$DISPLAY" ] || display=(xvfb-run -a)
MONO_IOMAP=all "${display[@]}" mono Update.exe -fileversion=version.txt -versionurl=$url/version.txt \
  -updatetexturl=$url/updates.txt -updatefileurl=$url/Installer.exe -processid=$app
sleep 1
kill -0 $app 2>/dev/null || echo "process $app (the program being updated) has ended"
cat installer.log 2>/dev/null || true
