#!/usr/bin/env bash
# Makes the sample company file that "Open sample" (frmNewdatabase, OPENSAMPLE) copies and attaches:
# site/Database_SQLScripts/AOEO2014_Sample_Datafile2014.mdf, a SQLite file of the SQL Server stand-in, built from
# AO2014_CreateTables.sql plus AO2014_SampleData.sql. It runs its own stand-in on a private port
# (ELRI_SAMPLE_PORT, default 14330) with a throwaway data folder, and compiles the small client make-sample.vb
# with stubs/vbnc. Nothing is done while the file is newer than both scripts.
set -euo pipefail
cd "$(dirname "$0")"
HERE=$(pwd); ROOT=$(cd .. && pwd)
SQL=$HERE/site/Database_SQLScripts
OUT=$SQL/AOEO2014_Sample_Datafile2014.mdf
PORT=${ELRI_SAMPLE_PORT:-14330}
if [ -f "$OUT" ] && [ "$OUT" -nt "$SQL/AO2014_CreateTables.sql" ] && [ "$OUT" -nt "$SQL/AO2014_SampleData.sql" ]; then exit 0; fi

DLL=$(ls "$ROOT"/stubs/SqlServer/bin/SqlServer.dll "$ROOT"/stubs/SqlServer/bin/*/*/SqlServer.dll 2>/dev/null | head -1 || true)
if [ -z "$DLL" ]; then
  dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v q >/dev/null
  DLL=$(ls "$ROOT"/stubs/SqlServer/bin/*/*/SqlServer.dll | head -1)
fi

TMP=$(mktemp -d)
PID=
cleanup() { if [ -n "$PID" ]; then kill "$PID" 2>/dev/null; wait "$PID" 2>/dev/null || true; fi; rm -rf "$TMP"; }
trap cleanup EXIT

"$ROOT/stubs/vbnc/vbnc" -quiet -target:exe -out:"$TMP/make-sample.exe" -r:System.Data.dll -r:System.Core.dll -r:System.Xml.Linq.dll "$HERE/make-sample.vb"

dotnet "$DLL" "$PORT" "$TMP/data" > "$TMP/sqlserver.log" 2>&1 &
PID=$!
for _ in $(seq 1 100); do (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && break; sleep 0.2; done

rm -f "$OUT" "$OUT-wal" "$OUT-shm"
: > "$TMP/sample.mdf"
if ! mono "$TMP/make-sample.exe" "127.0.0.1,$PORT" AO2014_Sample_Make "$TMP/sample.mdf" \
     "$SQL/AO2014_CreateTables.sql" "$SQL/AO2014_SampleData.sql"; then
  echo "make-sample: the sample company file was not made (stand-in log: $(tail -3 "$TMP/sqlserver.log"))" >&2
  exit 1
fi
mv "$TMP/sample.mdf" "$OUT"
echo "made $OUT"
