#!/usr/bin/env bash
# Builds the program, its tests and the stand-ins.
set -euo pipefail
cd "$(dirname "$0")/.."
for p in src/CloudService.vbproj tests/CloudService.Tests.vbproj stubs/*/*.vbproj; do
  [ -f "$p" ] || continue
  dotnet build "$p" -c Release -nologo -v q
done
