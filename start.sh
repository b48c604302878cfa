#!/usr/bin/env bash
# Builds lanvoNia and the export web service stand-in, starts the stand-in, and runs the service in the foreground
# under mono-service from the exe's folder. Stop it with: kill $(cat src/bin/Debug/net48/lanvoNia.lock)
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src
dotnet build stubs/ExportWebService
mono stubs/ExportWebService/bin/Debug/net48/ExportWebService.exe & stub=$!
trap 'kill $stub' EXIT
cd src/bin/Debug/net48
mkdir -p export
MONO_IOMAP=all xvfb-run -a mono-service --debug -l:"$PWD/lanvoNia.lock" "$PWD/lanvoNia.exe"
