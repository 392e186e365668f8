#!/usr/bin/env bash
# Sets up the database, builds the console host and runs it: SyncService at the ServiceUri of host/App.config.
set -euo pipefail
cd "$(dirname "$0")"
./setup.sh
dotnet build host -v q -nologo
exec mono host/bin/Debug/net48/Host.exe
