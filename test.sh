#!/usr/bin/env bash
# Builds and runs the tests: starts its own copy of the program (a fresh MariaDB on port 3308 and
# the host on http://127.0.0.1:8081/, data in .data/test), runs dotnet test, and stops what it started.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
export HTTP_PORT=8081 DB_PORT=3308 DATA_DIR=$ROOT/.data/test
export WEB_ROOT=$DATA_DIR/www LQ_BASE_URL=http://127.0.0.1:8081/
rm -rf "$DATA_DIR"
mkdir -p "$DATA_DIR"
if [ -f "$ROOT/src/package.json" ]; then (cd "$ROOT/src" && npm install --no-audit --no-fund --silent); fi
dotnet build "$ROOT/tests/LineQueueTicketingDisplay.Tests.vbproj" -nologo -v q
dotnet build "$ROOT/stubs/MonoOwinAdapter/MonoOwinAdapter.vbproj" -nologo -v q
# The web root is a copy of src/ whose Web.config points at the test database.
cp -r "$ROOT/src" "$WEB_ROOT"
sed -i "s/port=3307/port=$DB_PORT/g" "$WEB_ROOT/Web.config"
# The tests run the application's code in-process too, with the same settings.
cp "$WEB_ROOT/Web.config" "$ROOT/tests/bin/Debug/net48/LineQueueTicketingDisplay.Tests.dll.config"
"$ROOT/start.sh" >"$DATA_DIR/start.log" 2>&1 &
server=$!
trap 'rc=$?; kill $server 2>/dev/null; wait $server 2>/dev/null || true; exit $rc' EXIT
for _ in $(seq 120); do
  [ "$(curl -s -m 30 "$LQ_BASE_URL"api/test)" = true ] && break
  kill -0 $server 2>/dev/null || { cat "$DATA_DIR/start.log"; exit 1; }
  sleep 1
done
dotnet test "$ROOT/tests/LineQueueTicketingDisplay.Tests.vbproj" --no-build -nologo | tee "$DATA_DIR/test.log"
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\), Skipped: *\([0-9]*\).*/\2 passed, \1 failed, \3 skipped/p' "$DATA_DIR/test.log"
