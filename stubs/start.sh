#!/usr/bin/env bash
# Starts the device stand-in on a pseudo-terminal and the program against it on COM1.
# Options go to the stand-in: --mode 1|2, --version 1|2, --sn 11CHARS, --bootloader.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build src/EtherCanConfig.vbproj -v q -nologo
dotnet build stubs/GatewayDevice/GatewayDevice.vbproj -v q -nologo
link="${TMPDIR:-/tmp}/ethercan-com1-$$"
mono stubs/GatewayDevice/bin/Debug/net48/GatewayDevice.exe "$link" "$@" &
device=$!
trap 'kill $device' EXIT
while [ ! -e "$link" ]; do sleep 0.2; done
COM1="$link" mono src/bin/Debug/net48/EtherCanConfig.exe
