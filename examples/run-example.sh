#!/usr/bin/env bash
# Runs the RenleTro example against the Mach1 reader stand-in on this machine (build first).
set -eu
cd "$(dirname "$0")/.."
mono stubs/Mach1ReaderStandIn/bin/Debug/net48/Mach1ReaderStandIn.exe 3034257BF7194E4000001A85@1 3374257BF40C0E4000000190@2 >/dev/null &
standin=$!
trap 'kill $standin 2>/dev/null' EXIT
sleep 1.5
MONO_IOMAP=all mono examples/RenleTroExample/bin/Debug/net48/RenleTroExample.exe 127.0.0.1
