#!/usr/bin/env bash
# Installs what the project needs (as root), builds the example and runs it: example.sh PATH NAME
set -euo pipefail
cd "$(dirname "$0")"
source stubs/setup.sh
build_log=$(dotnet build -nologo example -o example/bin/run 2>&1) || { echo "$build_log"; exit 1; }
mono example/bin/run/Example.exe "$@"
