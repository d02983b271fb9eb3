#!/usr/bin/env bash
# Builds every part: the stand-ins in stubs/, 001, 003, 004, 002 and the tests.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p stubs/Licensing/bin
cc -shared -fPIC -o stubs/Licensing/bin/libbqlicensing.so stubs/Licensing/bqlicensing.c
for p in stubs/SqlServer/SqlServer.vbproj 001_ElriTec/src/ElriTec.vbproj 003_ElriTecAdmin/src/ElriTecAdmin.vbproj 004_AOEOWebService/src/AOEOWebService.vbproj 002_AOConvert/src/AOConvert.csproj \
         tests/ElriTec.Tests/ElriTec.Tests.vbproj tests/AOConvert.Tests/AOConvert.Tests.vbproj; do
  dotnet build "$p" -nologo -v q
done
bash 003_ElriTecAdmin/make-sample.sh
