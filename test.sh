#!/usr/bin/env bash
# Builds the whole solution and runs every test.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build FpgaLibraries.slnx -v q -clp:ErrorsOnly
dotnet test FpgaLibraries.slnx --no-build
