#!/usr/bin/env bash
# Starts ElriTec: builds the projects, then the SQL Server stand-in (127.0.0.1:1433),
# fastcgi-mono-server4 (127.0.0.1:9000) with the applications / (001), /Admin (003) and /AOEOWebService (004),
# and nginx on 127.0.0.1:8080 (config run/nginx.conf). stop.sh ends them by the pids kept in $ELRITEC_RUN.
# ELRITEC_RUN: pids, logs, nginx temp files (default /tmp/elritec-run);
# ELRITEC_DATA: the stand-in's database files (default ~/.elritec/sqldata); ELRITEC_PORT, ELRITEC_FCGI_PORT: other ports.
set -uo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)
RUN=${ELRITEC_RUN:-/tmp/elritec-run}
DATA=${ELRITEC_DATA:-$HOME/.elritec/sqldata}
PORT=${ELRITEC_PORT:-8080}      # nginx
FCGI=${ELRITEC_FCGI_PORT:-9000} # fastcgi-mono-server4
URL=http://127.0.0.1:$PORT/Default.aspx
mkdir -p "$RUN" "$DATA"

alive() { [ -f "$RUN/$1.pid" ] && kill -0 "$(cat "$RUN/$1.pid")" 2>/dev/null; }
port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_port() { for _ in $(seq 1 100); do port_open "$1" && return 0; sleep 0.2; done; return 1; }

for p in sqlserver fastcgi nginx; do
  if alive $p; then echo "ElriTec is already running ($p, pid $(cat "$RUN/$p.pid")); ./stop.sh first."; exit 1; fi
done
for p in $PORT $FCGI; do port_open $p && { echo "port $p is taken (ELRITEC_PORT / ELRITEC_FCGI_PORT choose others)"; exit 1; }; done

# Build (dotnet build is incremental: it compiles only what changed). A failed build keeps the last built dll;
# only the main application (001) is required.
build() { # project-file output-dll [required]
  local proj=$1 dll=$2 log="$RUN/build-$(basename "$1" .vbproj).log"
  [ -f "$proj" ] || return 0
  if ! dotnet build "$proj" -nologo -v q > "$log" 2>&1; then
    grep -E ': error ' "$log" | sort -u | head -10
    if [ -f "$dll" ]; then echo "build of $proj failed; using the last built $dll (log: $log)"
    elif [ -n "${3:-}" ]; then echo "build of $proj failed (log: $log)"; exit 1
    else echo "build of $proj failed: not served (log: $log)"; fi
  fi
}
# The licence stand-in, a native library that the 001 build copies next to ElriTec.dll (as build.sh makes it).
if [ -f stubs/Licensing/bqlicensing.c ] && [ ! stubs/Licensing/bin/libbqlicensing.so -nt stubs/Licensing/bqlicensing.c ]; then
  mkdir -p stubs/Licensing/bin
  cc -shared -fPIC -o stubs/Licensing/bin/libbqlicensing.so stubs/Licensing/bqlicensing.c || { echo "cc failed: the licence stand-in is needed"; exit 1; }
fi
build 001_ElriTec/src/ElriTec.vbproj 001_ElriTec/site/bin/ElriTec.dll required
build 003_ElriTecAdmin/src/ElriTecAdmin.vbproj 003_ElriTecAdmin/site/bin/ElriTecAdmin.dll
build 004_AOEOWebService/src/AOEOWebService.vbproj 004_AOEOWebService/site/bin/AOEOWebService.dll
sqldll() { ls stubs/SqlServer/bin/SqlServer.dll stubs/SqlServer/bin/*/*/SqlServer.dll 2>/dev/null | head -1; }
SQLPROJ=$(ls stubs/SqlServer/*.vbproj 2>/dev/null | head -1)
[ -n "$SQLPROJ" ] && build "$SQLPROJ" "$(sqldll)"
SQLDLL=$(sqldll)
[ -n "$SQLDLL" ] && { bash 003_ElriTecAdmin/make-sample.sh || echo "the sample company file was not made"; }

# The SQL Server stand-in, once it exists.
if [ -n "$SQLDLL" ]; then
  if port_open 1433; then echo "port 1433 is taken: not starting the SQL Server stand-in"; else
    nohup dotnet "$SQLDLL" 1433 "$DATA" > "$RUN/sqlserver.log" 2>&1 &
    echo $! > "$RUN/sqlserver.pid"
    wait_port 1433 || { echo "the SQL Server stand-in did not start (log: $RUN/sqlserver.log)"; ./stop.sh; exit 1; }
  fi
else
  echo "no SQL Server stand-in built (stubs/SqlServer): starting without a database"
fi

# Mono's ASP.NET compiles VB markup with "vbnc" from PATH: stubs/vbnc hands it to the SDK's VB compiler.
# ASP.NET runs the dlls from a shadow copy, where Mono looks for the licence stand-in only on the library path.
LD_LIBRARY_PATH="$ROOT/stubs/Licensing/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" \
PATH="$ROOT/stubs/vbnc:$PATH" nohup fastcgi-mono-server4 \
  --applications="/:$ROOT/001_ElriTec/site,/Admin:$ROOT/003_ElriTecAdmin/site,/AOEOWebService:$ROOT/004_AOEOWebService/site" \
  --socket=tcp:127.0.0.1:$FCGI > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
wait_port $FCGI || { echo "fastcgi-mono-server4 did not start (log: $RUN/fastcgi.log)"; ./stop.sh; exit 1; }

sed "s|@ROOT@|$ROOT|g; s|@RUN@|$RUN|g; s|127.0.0.1:8080|127.0.0.1:$PORT|; s|127.0.0.1:9000|127.0.0.1:$FCGI|" run/nginx.conf > "$RUN/nginx.conf"
nginx -p "$RUN" -c "$RUN/nginx.conf" 2>> "$RUN/nginx-error.log" || { echo "nginx did not start (log: $RUN/nginx-error.log)"; ./stop.sh; exit 1; }
wait_port $PORT || { echo "nginx is not listening on $PORT"; ./stop.sh; exit 1; }

echo "ElriTec is running: $URL  (logs in $RUN; stop with ./stop.sh)"
