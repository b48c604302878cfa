#!/usr/bin/env bash
# Builds lanvoNia, its tests and the export web service stand-in, starts the stand-in and runs the tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build stubs/ExportWebService
mono stubs/ExportWebService/bin/Debug/net48/ExportWebService.exe & stub=$!
trap 'kill $stub' EXIT
xvfb-run -a dotnet test tests
