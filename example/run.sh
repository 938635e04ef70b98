#!/usr/bin/env bash
# Starts the local servers when they aren't running, loads the example's seed and runs the example
# under Mono from the project's root.
set -euo pipefail
cd "$(dirname "$0")/.."
bash servers.sh
mysql -uroot < example/seed.sql
dotnet build example/Example.vbproj -nologo -v q
MONO_IOMAP=all mono example/bin/Debug/net48/Example.exe
