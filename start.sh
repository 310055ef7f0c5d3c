#!/usr/bin/env bash
# Starts the program: a private MariaDB (data in .data/), the build, and nginx in front of
# mono-fastcgi-server4 serving src/ on http://127.0.0.1:8080/. Ctrl-C stops it all.
# The test command sets HTTP_PORT, DB_PORT, DATA_DIR and WEB_ROOT to run its own copy.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
HTTP_PORT=${HTTP_PORT:-8080}
DB_PORT=${DB_PORT:-3307}
DATA_DIR=${DATA_DIR:-$ROOT/.data}
WEB_ROOT=${WEB_ROOT:-$ROOT/src}
mkdir -p "$DATA_DIR"
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT
trap exit INT TERM

# MariaDB, in old mode so that MySql.Data 6.9.5 can read its character sets.
if [ ! -d "$DATA_DIR/db/mysql" ]; then
  mariadb-install-db --no-defaults --user="$(id -un)" --datadir="$DATA_DIR/db" \
    --auth-root-authentication-method=normal >"$DATA_DIR/db-install.log"
fi
mariadbd --no-defaults --user="$(id -un)" --datadir="$DATA_DIR/db" --socket="$DATA_DIR/db.sock" \
  --pid-file="$DATA_DIR/db.pid" --bind-address=127.0.0.1 --port="$DB_PORT" \
  --old-mode=UTF8_IS_UTF8MB3,NO_NULL_COLLATION_IDS 2>"$DATA_DIR/db.log" &
for _ in $(seq 60); do mariadb-admin --socket="$DATA_DIR/db.sock" -uroot ping >/dev/null 2>&1 && break; sleep 0.5; done
mariadb --socket="$DATA_DIR/db.sock" -uroot <<SQL
CREATE DATABASE IF NOT EXISTS linequeue;
CREATE USER IF NOT EXISTS 'linequeue'@'127.0.0.1' IDENTIFIED BY 'linequeue';
GRANT ALL ON linequeue.* TO 'linequeue'@'127.0.0.1';
SQL
mariadb --socket="$DATA_DIR/db.sock" -uroot linequeue <"$ROOT/db/schema.sql"

# Build: front-end packages from the npm registry, then the application and the Mono adapter
# (stubs/MonoOwinAdapter, which references it) into src/bin/.
if [ -f "$ROOT/src/package.json" ]; then (cd "$ROOT/src" && npm install --no-audit --no-fund --silent); fi
dotnet build "$ROOT/stubs/MonoOwinAdapter/MonoOwinAdapter.vbproj" -nologo -v q

# Host: mono-fastcgi-server4 behind nginx.
rm -f "$DATA_DIR/fastcgi.sock"
fastcgi-mono-server4 /applications=/:"$WEB_ROOT" /socket=unix /filename="$DATA_DIR/fastcgi.sock" \
  >"$DATA_DIR/fastcgi.log" 2>&1 &
mkdir -p "$DATA_DIR"/nginx-{body,fastcgi,proxy}
sed -e "s|@ROOT@|$WEB_ROOT|g; s|@PORT@|$HTTP_PORT|g; s|@DATA@|$DATA_DIR|g; s|@USER@|$(id -un)|g" \
  "$ROOT/stubs/nginx.conf" >"$DATA_DIR/nginx.conf"
nginx -c "$DATA_DIR/nginx.conf" -e "$DATA_DIR/nginx-error.log" &
echo "Serving http://127.0.0.1:$HTTP_PORT/"
wait
