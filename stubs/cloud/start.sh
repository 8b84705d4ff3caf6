#!/usr/bin/env bash
# Stand-in for the cloud API: starts it on http://127.0.0.1:8088/api/ when it is not running, with
# the pending documents of documentos/ and a batch size of 20 rows.
cd "$(dirname "$0")"
if ! (exec 3<>/dev/tcp/127.0.0.1/8088) 2>/dev/null; then
  nohup dotnet bin/Release/CloudStub.dll "$PWD/documentos" 20 >/tmp/cloudservice-cloud.log 2>&1 &
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/8088) 2>/dev/null && break; sleep 0.2; done
fi
true
