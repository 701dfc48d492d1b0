#!/usr/bin/env bash
# Builds the whole suite and runs its tests under Mono: starts the SFTP server they use, then
# dotnet test on the solution. The tests start the portal stand-in themselves.
set -euo pipefail
cd "$(dirname "$0")/.."
bash tests/sftp-server.sh
dotnet test InfoRennevan.sln
