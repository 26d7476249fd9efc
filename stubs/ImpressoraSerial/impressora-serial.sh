#!/bin/sh
# Stand-in for the serial thermal receipt printer (Sweda/Daruma on a COM port): a pseudo-terminal
# made by socat; the program writes to PORTA (a link to the pty) and every byte reaching the far
# end is kept in SAIDA. The command runs with sinais-pty.c preloaded (a pty has no DTR/RTS lines).
# Uso: impressora-serial.sh PORTA SAIDA comando [argumentos...]   (needs socat and a C compiler)
set -e
PORTA=$1; SAIDA=$2; shift 2
AQUI=$(cd "$(dirname "$0")" && pwd)
SHIM=${TMPDIR:-/tmp}/sinais-pty.so
[ "$SHIM" -nt "$AQUI/sinais-pty.c" ] || cc -shared -fPIC -O2 -o "$SHIM" "$AQUI/sinais-pty.c" -ldl
rm -f "$PORTA"
socat -u PTY,raw,echo=0,link="$PORTA" OPEN:"$SAIDA",creat,trunc &
SOCAT=$!
i=0
while [ ! -e "$PORTA" ] && [ $i -lt 100 ]; do sleep 0.1; i=$((i+1)); done
set +e
LD_PRELOAD="$SHIM" "$@"
RC=$?
sleep 0.5
kill $SOCAT 2>/dev/null
wait $SOCAT 2>/dev/null
exit $RC
