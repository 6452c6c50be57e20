#!/usr/bin/env bash
# Builds the site and the tests, starts everything (scripts/start.sh), then runs the tests.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
bash "$ROOT/scripts/start.sh"
dotnet test "$ROOT/tests/UICashWeb.Tests.vbproj" -nologo "$@"
