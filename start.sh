#!/usr/bin/env bash
# Starts ElriTec: builds everything (build.sh), then the SQL Server stand-in (127.0.0.1:1433),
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

# Build (incremental: build.sh compiles only what changed) and the sample company file.
bash build.sh > "$RUN/build.log" 2>&1 || { grep -E ': error ' "$RUN/build.log" | sort -u | head -10; echo "build failed (log: $RUN/build.log)"; exit 1; }

# The SQL Server stand-in.
if port_open 1433; then echo "port 1433 is taken: not starting the SQL Server stand-in"; else
  nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 "$DATA" > "$RUN/sqlserver.log" 2>&1 &
  echo $! > "$RUN/sqlserver.pid"
  wait_port 1433 || { echo "the SQL Server stand-in did not start (log: $RUN/sqlserver.log)"; ./stop.sh; exit 1; }
fi

# Mono's ASP.NET compiles VB markup with "vbnc" from PATH: stubs/vbnc hands it to the SDK's VB compiler.
# Where ASP.NET runs the dlls from a shadow copy (web.config turns that off), Mono finds the licence stand-in only on the library path.
# The server runs from a copy in $RUN beside run/fastcgi-mono-server4.exe.config (Mono reads a program's config from
# beside the file it runs; the package's own is in the GAC): see that file.
FCGI_EXE=$(sed -n 's/.*"\(.*fastcgi-mono-server4\.exe\)".*/\1/p' "$(command -v fastcgi-mono-server4)")
cp "${FCGI_EXE:-/usr/lib/mono/4.5/fastcgi-mono-server4.exe}" "$RUN/fastcgi-mono-server4.exe"
cp run/fastcgi-mono-server4.exe.config "$RUN/"
LD_LIBRARY_PATH="$ROOT/stubs/Licensing/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" \
PATH="$ROOT/stubs/vbnc:$PATH" nohup mono "$RUN/fastcgi-mono-server4.exe" \
  --applications="/:$ROOT/001_ElriTec/site,/Admin:$ROOT/003_ElriTecAdmin/site,/AOEOWebService:$ROOT/004_AOEOWebService/site" \
  --socket=tcp:127.0.0.1:$FCGI > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
wait_port $FCGI || { echo "fastcgi-mono-server4 did not start (log: $RUN/fastcgi.log)"; ./stop.sh; exit 1; }

sed "s|@ROOT@|$ROOT|g; s|@RUN@|$RUN|g; s|127.0.0.1:8080|127.0.0.1:$PORT|; s|127.0.0.1:9000|127.0.0.1:$FCGI|" run/nginx.conf > "$RUN/nginx.conf"
nginx -p "$RUN" -c "$RUN/nginx.conf" 2>> "$RUN/nginx-error.log" || { echo "nginx did not start (log: $RUN/nginx-error.log)"; ./stop.sh; exit 1; }
wait_port $PORT || { echo "nginx is not listening on $PORT"; ./stop.sh; exit 1; }

echo "ElriTec is running: $URL  (logs in $RUN; stop with ./stop.sh)"
