#!/usr/bin/env bash
# Builds every part: the stand-ins in stubs/, 001, 003, 004, 002 and the tests.
set -euo pipefail
cd "$(dirname "$0")"
for p in 001_ElriTec/src/ElriTec.vbproj 002_AOConvert/src/AOConvert.csproj \
         tests/ElriTec.Tests/ElriTec.Tests.vbproj tests/AOConvert.Tests/AOConvert.Tests.vbproj; do
  dotnet build "$p" -nologo -v q
done
