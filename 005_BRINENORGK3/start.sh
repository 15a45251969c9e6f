#!/usr/bin/env bash
# Builds the solution and starts the program (part 005) with the account service stand-in
# (stubs/AccountServer) on this machine; the stand-in stops when the program ends.
# Arguments: user name and password from the stand-in's data/users.json (default trader / trader-pass),
# and optionally a workspace file to open. Without a display, run it under xvfb-run -a.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build GK3.sln -v q -nologo
mono stubs/AccountServer/bin/Debug/net48/AccountServer.exe &
server=$!
trap 'kill $server' EXIT
sleep 2
mono bin/Debug/BRINENOR.GK3.exe "${1:-trader}" "${2:-trader-pass}" ${3:+"$3"}
