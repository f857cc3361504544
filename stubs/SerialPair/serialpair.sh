#!/usr/bin/env bash
# Stand-in for a null-modem cable between two serial ports: a pty pair joined by socat, its two
# ends linked as DIR/COM1 and DIR/COM2 (programs that open "COM1" from DIR reach the first).
# Programs using Mono's SerialPort on an end must run with LD_PRELOAD=<this folder>/libptyshim.so
# (built here from ptyshim.c), which lets SerialPort open a pty.
#   serialpair.sh --build   builds the shim and prints its path
#   serialpair.sh DIR       builds the shim, joins the ports and stays until it is stopped
set -eu
here=$(cd "$(dirname "$0")" && pwd)
shim=$here/libptyshim.so
if [ ! -f "$shim" ] || [ "$here/ptyshim.c" -nt "$shim" ]; then
  gcc -shared -fPIC -O2 -o "$shim" "$here/ptyshim.c" -ldl
fi
if [ "${1:-}" = "--build" ]; then
  echo "$shim"
  exit 0
fi
dir=${1:?usage: serialpair.sh DIR | --build}
mkdir -p "$dir"
rm -f "$dir/COM1" "$dir/COM2"
socat pty,raw,echo=0,link="$dir/COM1" pty,raw,echo=0,link="$dir/COM2" &
socat_pid=$!
trap 'kill $socat_pid 2>/dev/null; rm -f "$dir/COM1" "$dir/COM2"' EXIT INT TERM
while [ ! -e "$dir/COM1" ] || [ ! -e "$dir/COM2" ]; do sleep 0.05; done
# Holding both ends open keeps the pair alive while the programs close and open their ports.
exec 3<>"$dir/COM1" 4<>"$dir/COM2"
echo "serial pair: $dir/COM1 <-> $dir/COM2"
wait $socat_pid
