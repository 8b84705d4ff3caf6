#!/usr/bin/env bash
# Starts what the program needs here: an X display, and the stand-ins in stubs/ (PostgreSQL with
# the SQL Server stand-in, and the cloud stand-in) when they are not running yet.
source "$(dirname "${BASH_SOURCE[0]}")/env.sh"
for s in "$ROOT"/stubs/*/start.sh; do
  [ -f "$s" ] && bash "$s"
done
true
