#!/usr/bin/env bash
# OfficeWall in one script.
#   bash run.sh start : MariaDB, then the web host at http://127.0.0.1:8080/, in the foreground
#   bash run.sh test  : installs what is missing, builds, starts a fresh MariaDB and the web host,
#                       runs every test under Mono and prints "N passed, N failed"
set -euo pipefail
export HOME=${HOME:-/root}
ROOT=$(cd "$(dirname "$0")" && pwd)
WEB=$ROOT/001_OfficeWall/src
TESTS=$ROOT/tests/OfficeWall.Tests
RUN=$ROOT/.run
PIDS=()

install_missing() {
  local need=""
  command -v mono >/dev/null || need="$need mono-complete"
  [ -x /usr/sbin/mariadbd ] || need="$need mariadb-server"
  [ -x /usr/sbin/nginx ] || need="$need nginx-light"
  command -v fastcgi-mono-server4 >/dev/null || need="$need mono-fastcgi-server4"
  if [ -n "$need" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
  fi
}

build() {
  dotnet build -nologo -v q "$WEB/OfficeWall.vbproj"
  [ "${1:-}" = tests ] && dotnet build -nologo -v q "$TESTS/OfficeWall.Tests.vbproj"
  return 0
}

# nginx and MariaDB stop on SIGTERM; fastcgi-mono-server4 ignores it and gets SIGKILL
stop_all() {
  [ ${#PIDS[@]} -gt 0 ] || return 0
  kill "${PIDS[@]}" 2>/dev/null || true
  [ -n "${FCGI_PID:-}" ] && kill -9 "$FCGI_PID" 2>/dev/null
  (sleep 20; kill -9 "${PIDS[@]}" 2>/dev/null) &
  local killer=$!
  wait "${PIDS[@]}" 2>/dev/null || true
  kill "$killer" 2>/dev/null || true
}

# MariaDB on 127.0.0.1:3306 with its data in $1, and the app's user
start_db() {
  local dir=$1
  mkdir -p "$dir"
  cat > "$dir/my.cnf" <<CNF
[mysqld]
user=root
datadir=$dir/data
socket=$dir/mysqld.sock
pid-file=$dir/mysqld.pid
port=3306
bind-address=127.0.0.1
character-set-server=utf8mb4
old-mode=NO_NULL_COLLATION_IDS
CNF
  [ -d "$dir/data/mysql" ] || mariadb-install-db --defaults-file="$dir/my.cnf" --user=root >"$dir/install.log" 2>&1
  /usr/sbin/mariadbd --defaults-file="$dir/my.cnf" >"$dir/mariadb.log" 2>&1 &
  PIDS+=($!)
  for _ in $(seq 60); do
    mariadb --socket="$dir/mysqld.sock" -uroot -e "SELECT 1" >/dev/null 2>&1 && break
    sleep 1
  done
  mariadb --socket="$dir/mysqld.sock" -uroot -e "
    CREATE USER IF NOT EXISTS 'officewall'@'localhost' IDENTIFIED BY 'officewall';
    CREATE USER IF NOT EXISTS 'officewall'@'127.0.0.1' IDENTIFIED BY 'officewall';
    GRANT ALL ON officewall.* TO 'officewall'@'localhost';
    GRANT ALL ON officewall.* TO 'officewall'@'127.0.0.1';"
}

# fastcgi-mono-server4 behind nginx on http://127.0.0.1:8080/
start_web() {
  local dir=$RUN/nginx
  mkdir -p "$dir/tmp"
  cat > "$dir/nginx.conf" <<CONF
daemon off;
pid $dir/nginx.pid;
error_log $dir/error.log;
events {}
http {
  access_log $dir/access.log;
  client_body_temp_path $dir/tmp/body;
  fastcgi_temp_path $dir/tmp/fastcgi;
  proxy_temp_path $dir/tmp/proxy;
  uwsgi_temp_path $dir/tmp/uwsgi;
  scgi_temp_path $dir/tmp/scgi;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:8080;
    root $WEB;
    location / {
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
  fastcgi-mono-server4 --applications=/:"$WEB" --socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1 &
  FCGI_PID=$!
  PIDS+=($FCGI_PID)
  /usr/sbin/nginx -c "$dir/nginx.conf" &
  PIDS+=($!)
  for _ in $(seq 120); do
    curl -sf -o /dev/null -m 60 http://127.0.0.1:8080/Login.aspx && return 0
    sleep 1
  done
  echo "the web host did not answer" >&2
  return 1
}

run_tests() {
  local out=$RUN/xunit.log status=0
  rm -rf "$RUN/testdb"
  start_db "$RUN/testdb"
  start_web
  mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    "$TESTS/bin/Debug/net48/OfficeWall.Tests.dll" -parallel none 2>&1 | tee "$out" || status=1
  local line total failed skipped errors
  line=$(grep -E "Total: [0-9]+" "$out" | tail -n 1)
  total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line")
  errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line")
  failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
  skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
  echo "$((total - failed - skipped - errors)) passed, $((failed + errors)) failed"
  [ "$status" = 0 ] && [ "$((failed + errors))" = 0 ] && [ "$total" -gt 0 ]
}

mkdir -p "$RUN"
trap stop_all EXIT
trap "exit 130" INT TERM
case "${1:-}" in
  start)
    install_missing
    build
    start_db "$RUN/db"
    start_web
    echo "OfficeWall is at http://127.0.0.1:8080/Login.aspx (Ctrl+C stops it)"
    wait -n "${PIDS[@]}"
    ;;
  test)
    install_missing
    build tests
    run_tests
    ;;
  *)
    echo "usage: bash run.sh start|test" >&2
    exit 2
    ;;
esac
