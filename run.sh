#!/usr/bin/env bash
# ./run.sh start : builds, starts MariaDB, creates the database from db/, serves src/ on http://127.0.0.1:8080
# ./run.sh test  : the same, then runs the tests in tests/
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
PORT=8080

stop() {
  for pid in "$RUN"/*.pid; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true; done
  sleep 1
}

start() {
  dotnet build "$ROOT/src/App.vbproj" -nologo -v:q
  mkdir -p "$RUN"
  stop
  rm -rf "$RUN/mysql" && mkdir -p "$RUN/mysql"
  mariadb-install-db --user="$(id -un)" --datadir="$RUN/mysql" --auth-root-authentication-method=socket >"$RUN/install-db.log" 2>&1
  mariadbd --no-defaults --user="$(id -un)" --datadir="$RUN/mysql" --socket="$RUN/mysqld.sock" --bind-address=127.0.0.1 --port=3306 \
    --pid-file="$RUN/mariadb.pid" >"$RUN/mariadb.log" 2>&1 &
  for _ in $(seq 60); do [ -S "$RUN/mysqld.sock" ] && break; sleep 0.5; done
  sql="mariadb --socket=$RUN/mysqld.sock -u root"
  $sql -e "CREATE DATABASE inventory CHARACTER SET utf8mb4; CREATE USER 'inventory'@'127.0.0.1' IDENTIFIED BY 'inventory';
    CREATE USER 'inventory'@'localhost' IDENTIFIED BY 'inventory'; GRANT ALL ON inventory.* TO 'inventory'@'127.0.0.1', 'inventory'@'localhost';"
  $sql inventory <"$ROOT/db/schema.sql"
  $sql inventory <"$ROOT/db/example.sql"

  MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1 &
  echo $! >"$RUN/fastcgi.pid"
  cat >"$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    location / {
      root $ROOT/src;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
  nginx -p "$RUN" -c "$RUN/nginx.conf"
  URL="http://127.0.0.1:$PORT/AddMultiMaterials.aspx?InvenID=1&DocumentID=2&DocumentShopID=1&documentTypeID=2&requestFormID=AddReduceStock_New&LangID=1&StaffID=1&StaffRoleID=1&RequestDocumentTypeID=2&TranferDocumentTypeID=3"
  for _ in $(seq 120); do curl -sf -o /dev/null "$URL" && break; sleep 1; done
  echo "$URL"
}

case "${1:-start}" in
  start) start ;;
  test) start; dotnet test "$ROOT/tests/Tests.vbproj" -nologo ;;
  stop) stop ;;
esac
