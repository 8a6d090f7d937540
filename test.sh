#!/usr/bin/env bash
# Installs what the project needs (as root), builds the library and its tests, and runs them.
set -euo pipefail
cd "$(dirname "$0")"
source stubs/setup.sh
# The tests run in the test host's own AppDomain: unloading a second one aborts the threads that
# Mono's directory client leaves reading, and Mono now and then crashes or hangs on that.
xvfb-run -a dotnet test tests -- RunConfiguration.DisableAppDomain=true
