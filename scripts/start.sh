#!/usr/bin/env bash
# Builds and starts the program with its stand-ins. Arguments go to the program ("debug",
# "recovery").
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/build.sh
source scripts/services.sh
cd src/bin/Release
exec mono CloudService.exe "$@"
