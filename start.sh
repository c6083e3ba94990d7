#!/bin/bash
# Installs what the machine lacks, builds the site and serves it on http://127.0.0.1:$PORT.
# FRESH_DB=1 reloads the database from src/App_Data/cas.sql. Stop the site: kill $(cat .run/*.pid)
set -e
cd "$(dirname "$0")"
ROOT=$PWD; SITE=$ROOT/src; RUN=$ROOT/.run; PORT=${PORT:-8080}
mkdir -p "$RUN/bin"
if ! dpkg -s mono-complete mono-fastcgi-server4 nginx-light postgresql >/dev/null 2>&1; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete mono-fastcgi-server4 nginx-light postgresql
fi
for f in "$RUN"/*.pid; do
  [ -f "$f" ] || continue
  p=$(cat "$f"); rm -f "$f"; kill "$p" 2>/dev/null || continue
  while kill -0 "$p" 2>/dev/null; do sleep 0.2; done
done
(cd src && npm ci --silent)
dotnet build src/App.vbproj -nologo -v q

read -r V _ < <(pg_lsclusters -h | head -1)
pg_ctlcluster "$V" main start 2>/dev/null && echo "$V" > "$RUN/postgres.started" || true
sql() { su postgres -c "psql -qtAc \"$1\""; }
[ -n "$FRESH_DB" ] && sql "DROP DATABASE IF EXISTS cas"
if [ "$(sql "SELECT 1 FROM pg_database WHERE datname = 'cas'")" != 1 ]; then
  [ "$(sql "SELECT 1 FROM pg_roles WHERE rolname = 'cas'")" = 1 ] || sql "CREATE ROLE cas LOGIN PASSWORD 'cas'"
  sql "CREATE DATABASE cas OWNER cas"
  PGPASSWORD=cas psql -q -h 127.0.0.1 -U cas -d cas -v ON_ERROR_STOP=1 -f src/App_Data/cas.sql
fi

# Mono compiles the .aspx markup with a program named vbnc: Roslyn's vbc.exe stands in for it,
# run again should it hang, as it has been seen to do now and then under Mono.
cat > "$RUN/bin/vbnc" <<SHIM
#!/bin/sh
for i in 1 2 3; do timeout 60 mono $HOME/.nuget/packages/microsoft.net.compilers.toolset/4.0.1/tasks/net472/vbc.exe "\$@"; rc=\$?; [ \$rc = 124 ] || exit \$rc; done; exit 1
SHIM
chmod +x "$RUN/bin/vbnc"
PATH=$RUN/bin:$PATH fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:9000 </dev/null >"$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
cat > "$RUN/nginx.conf" <<CONF
daemon off; pid $RUN/nginx.run; error_log $RUN/nginx.log;
events {}
http {
  access_log off; client_body_temp_path $RUN; fastcgi_temp_path $RUN;
  server {
    listen 127.0.0.1:$PORT; root $SITE; index FA_OPMarking.aspx;
    location / {
      fastcgi_pass 127.0.0.1:9000; include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
nginx -c "$RUN/nginx.conf" </dev/null >"$RUN/nginx.log" 2>&1 &
echo $! > "$RUN/nginx.pid"
URL=http://127.0.0.1:$PORT/FA_OPMarking.aspx
for i in $(seq 90); do
  curl -sf -o /dev/null -m 60 -L "$URL" && { echo "$URL"; exit 0; }
  sleep 2
done
echo "the site did not answer: see $RUN/*.log" >&2; exit 1
