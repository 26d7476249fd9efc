#!/usr/bin/env bash
# Builds everything and runs every test: starts a private MariaDB (scripts/db.sh) and the stand-ins
# (stubs/Servidores) on loopback, points the programs at them, runs `dotnet test`, stops them.
set -eu
ROOT=$(cd "$(dirname "$0")/.." && pwd)
cd "$ROOT"
export DB_PORT=${DB_PORT:-33062}
export DB_DIR=${DB_DIR:-$(mktemp -d /tmp/enterprise-db.XXXX)}
export MONO_IOMAP=all
dotnet build Enterprise.sln -nologo -v q
scripts/db.sh start
source "$DB_DIR/env"
source scripts/enderecos.sh
mono stubs/Servidores/bin/Debug/net48/Servidores.exe >"$DB_DIR/servidores.log" 2>&1 &
STUBS=$!
trap 'kill $STUBS 2>/dev/null || true; scripts/db.sh stop' EXIT
for _ in $(seq 30); do curl -s -o /dev/null "$JRSERVIDOR_URL/" && break; sleep 1; done
status=0
for p in tests/*/*.csproj tests/*/*.vbproj; do
  [ -f "$p" ] || continue
  dotnet test "$p" --no-build -nologo 2>&1 | tee -a "$DB_DIR/testes.log"
  [ "${PIPESTATUS[0]}" = 0 ] || status=1
done
# One closing line for all the projects.
grep -E '^(Passed|Failed)!' "$DB_DIR/testes.log" | sed -E 's/.*Failed: *([0-9]+), Passed: *([0-9]+).*/\1 \2/' |
  awk '{f+=$1; p+=$2} END {printf "%d passed, %d failed\n", p, f}'
exit $status
