#!/usr/bin/env bash
# Installs what the project needs (as root), builds the example and runs it: example.sh PATH NAME
set -euo pipefail
cd "$(dirname "$0")"
source stubs/setup.sh
dotnet build -nologo -v q -clp:ErrorsOnly example -o example/bin/run
mono example/bin/run/Example.exe "$@"
