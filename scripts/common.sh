# Shared by test.sh and start.sh: installs what is missing, starts the project's own MariaDB,
# builds, and serves src/ with fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT.
set -euo pipefail
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
RUN="$ROOT/.run"
PORT=${PORT:-8080}
# The database's port, name and login are those of Web.config's connection string.
setting() { sed -n "s/.*[\";]$1=\([^;\"]*\).*/\1/p" "$ROOT/src/Web.config"; }
DB_PORT=$(setting Port)
DB_NAME=$(setting Database)
DB_USER=$(setting Uid)
DB_PASS=$(setting Pwd)
SQL=(mariadb --no-defaults --socket="$RUN/mysqld.sock" -uroot)
PIDS=()

install_missing() {
  local missing=()
  for pkg in mono-devel mono-fastcgi-server4 nginx-light mariadb-server; do
    dpkg -s "$pkg" >/dev/null 2>&1 || missing+=("$pkg")
  done
  if [ ${#missing[@]} -gt 0 ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y "${missing[@]}"
  fi
}

stop_all() {
  for pid in "${PIDS[@]}"; do kill "$pid" 2>/dev/null || true; done
  wait 2>/dev/null || true
}

start_database() {
  mkdir -p "$RUN"
  if [ ! -d "$RUN/mysql/mysql" ]; then
    mariadb-install-db --no-defaults --user=root --datadir="$RUN/mysql" --lower-case-table-names=1 >"$RUN/install-db.log"
  fi
  mariadbd --no-defaults --user=root --datadir="$RUN/mysql" --port="$DB_PORT" --bind-address=127.0.0.1 \
    --socket="$RUN/mysqld.sock" --pid-file="$RUN/mysqld.pid" --lower-case-table-names=1 \
    --log-error="$RUN/mysqld.log" &
  PIDS+=($!)
  for _ in $(seq 60); do "${SQL[@]}" -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
  "${SQL[@]}" -e "CREATE USER IF NOT EXISTS '$DB_USER'@'127.0.0.1' IDENTIFIED BY '$DB_PASS';
    GRANT ALL ON \`$DB_NAME\`.* TO '$DB_USER'@'127.0.0.1';"
}

# With "fresh" the database is dropped and made anew; otherwise it is made only when missing.
load_schema() {
  [ "${1:-}" = fresh ] && "${SQL[@]}" -e "DROP DATABASE IF EXISTS \`$DB_NAME\`"
  if ! "${SQL[@]}" -e "USE \`$DB_NAME\`" 2>/dev/null; then
    "${SQL[@]}" -e "CREATE DATABASE \`$DB_NAME\` CHARACTER SET utf8mb4"
    "${SQL[@]}" "$DB_NAME" <"$ROOT/db/schema.sql"
  fi
}

build() {
  dotnet build "$ROOT/${1:-src/App.vbproj}" -nologo -v q
}

serve() {
  cat >"$RUN/nginx.conf" <<CONF
user root;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
daemon off;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/nginx-body;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$RUN/fastcgi.sock;
    }
  }
}
CONF
  rm -f "$RUN/fastcgi.sock"
  MONO_IOMAP=all fastcgi-mono-server4 --applications=/:"$ROOT/src" --socket=unix:"$RUN/fastcgi.sock" \
    --logfile="$RUN/fastcgi.log" >"$RUN/fastcgi.out" 2>&1 &
  PIDS+=($!)
  nginx -c "$RUN/nginx.conf" -p "$RUN" &
  PIDS+=($!)
  for _ in $(seq 120); do
    curl -sf -X POST -H 'Content-Type: application/json' -d '{}' \
      "http://127.0.0.1:$PORT/ServiceInventory.asmx/Hellword" >/dev/null && return 0
    sleep 1
  done
  echo "the service did not answer on port $PORT" >&2
  return 1
}
