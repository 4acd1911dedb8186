#!/usr/bin/env bash
# Starts the player: builds it and runs it under Mono.
set -e
cd "$(dirname "$0")/.."
dotnet build src -nologo -v q
mono src/bin/Debug/net48/fennolio.exe
