#!/usr/bin/env bash
# Starts the site on fresh seed data, runs the tests in tests/ and stops what it started.
set -euo pipefail
cd "$(dirname "$0")/.."
trap 'bash scripts/stop.sh all' EXIT
bash scripts/start.sh
dotnet test tests/Tests.vbproj -nologo
