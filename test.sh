#!/usr/bin/env bash
# Builds everything, starts a fresh stand-in site on localhost:$PORT (default 8089), runs all tests
# (unit tests and HTTP tests against the site), then stops the site.
set -euo pipefail
cd "$(dirname "$0")"
export PORT=${PORT:-8089} BUILD=build/test MONO_IOMAP=all DOCVIEW_SITE=$PWD/build/test/site
./start.sh --stop
rm -rf "$BUILD"
trap './start.sh --stop' EXIT
./start.sh --background
DOCVIEW_URL="http://localhost:$PORT" dotnet test tests/DocView.Tests.vbproj --nologo
