#!/usr/bin/env bash
# For running the programs by hand: builds the stand-ins, starts the private MariaDB (scripts/db.sh) and
# the stand-ins on loopback, and leaves both running. Then: source /tmp/enterprise-db/env; source scripts/enderecos.sh
set -eu
ROOT=$(cd "$(dirname "$0")/.." && pwd)
cd "$ROOT"
dotnet build stubs/Servidores/Servidores.csproj -nologo -v q
scripts/db.sh start
pkill -f Servidores.exe 2>/dev/null || true
nohup mono stubs/Servidores/bin/Debug/net48/Servidores.exe >/tmp/enterprise-db/servidores.log 2>&1 &
echo "stand-ins started (log: /tmp/enterprise-db/servidores.log)"
