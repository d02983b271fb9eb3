#!/usr/bin/env bash
# Builds every part: the stand-ins in stubs/, 001, 003, 004, 002 and the tests; fetches the site's browser libraries (npm).
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p stubs/Licensing/bin
cc -shared -fPIC -o stubs/Licensing/bin/libbqlicensing.so stubs/Licensing/bqlicensing.c
for p in stubs/SqlServer/SqlServer.vbproj 001_ElriTec/src/ElriTec.vbproj 003_ElriTecAdmin/src/ElriTecAdmin.vbproj 004_AOEOWebService/src/AOEOWebService.vbproj 002_AOConvert/src/AOConvert.csproj \
         tests/ElriTec.Tests/ElriTec.Tests.vbproj tests/AOConvert.Tests/AOConvert.Tests.vbproj; do
  dotnet build "$p" -nologo -v q
done
bash 003_ElriTecAdmin/make-sample.sh
# jQuery and jQuery UI (npm, package.json) for the pages' dialogs, served from the site's Scripts folder.
[ -d node_modules/jquery-ui/dist ] || npm ci --no-audit --no-fund
mkdir -p 001_ElriTec/site/Scripts
cp node_modules/jquery/dist/jquery.min.js 001_ElriTec/site/Scripts/
cp -r node_modules/jquery-ui/dist/. 001_ElriTec/site/Scripts/jquery-ui
