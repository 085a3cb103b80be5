#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests (outside: restore needs the network), then runs
# the tests inside the sandbox (stubs/sandbox.sh) under Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Sellator.Tests.vbproj
stubs/sandbox.sh xvfb-run -a dotnet test tests/Sellator.Tests.vbproj --no-build "$@"
