#!/usr/bin/env bash
# STAND-IN for a serial line: a pseudo-terminal pair from socat, until it is stopped.
# Usage: serial-line.sh <COM number> <peer path>
# RSClient opens COM port n as /dev/ttyS<n-1>, which becomes one end; <peer path> is the other end,
# for a terminal stand-in. The server must run with LD_PRELOAD=<this folder>/ptyshim.so, built here,
# so that its serial port opens on a pty (use Parity 0: a pty takes no parity).
set -e
here=$(cd "$(dirname "$0")" && pwd)
[ "$here/ptyshim.so" -nt "$here/ptyshim.c" ] || gcc -shared -fPIC -o "$here/ptyshim.so" "$here/ptyshim.c" -ldl
exec socat pty,raw,echo=0,link=/dev/ttyS$(( $1 - 1 )) pty,raw,echo=0,link="$2"
