#!/usr/bin/env bash
# Builds and starts the site with start.sh (same settings), then runs the tests in tests/ against it.
set -euo pipefail
cd "$(dirname "$0")"
./start.sh
SITE_URL="http://localhost:${PORT:-8080}/" SITE_ROOT="$PWD/src" dotnet test tests/Tests.vbproj
