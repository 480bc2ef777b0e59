#!/bin/bash
# Starts the program: builds, starts the Zalmenia server stand-in on a local port (PORT, default
# 8765) with a fresh copy of its data, and loads the add-in into the Outlook stand-in with a fresh
# copy of the sample mailbox. Commands are read from the terminal; the add-in's forms show on the
# display (under Xvfb when there is none).
set -e
cd "$(dirname "$0")/.."
dotnet build LanteRa.slnx -c Release -nologo -v q
port=${PORT:-8765}
work=$(mktemp -d)
cp -r stubs/Start/mailbox "$work/mailbox"
cp -r stubs/Server/data "$work/server"
mono stubs/Server/bin/Release/net48/ZalmeniaServer.exe "$port" "$work/server" &
server=$!
trap 'kill $server 2>/dev/null' EXIT
export MONO_IOMAP=all MONO_BROWSER_ENGINE=webkit http_proxy=http://127.0.0.1:$port
echo "In Options type: Zalmenia URL 127.0.0.1:$port, user name demo, password demo123, company ID ZA01"
if [ -z "$DISPLAY" ]; then xvfb="xvfb-run -a"; fi
$xvfb mono stubs/Start/bin/Release/net48/Start.exe "$work/mailbox"
