#!/usr/bin/env bash
# Installs what the project needs (as root), builds the library and its tests, and runs them.
set -euo pipefail
cd "$(dirname "$0")"
source stubs/setup.sh
xvfb-run -a dotnet test tests
