#!/usr/bin/env bash
# Stand-in for a null-modem cable between two serial ports: a pty pair joined by socat, its two
# ends linked as DIR/COM1 and DIR/COM2 (programs that open "COM1" from DIR reach the first), or
# under the two names given (e.g. /dev ttyUSB90 ttyUSB91, names that SerialPort.GetPortNames lists).
# Programs using Mono's SerialPort on an end must run with LD_PRELOAD=<this folder>/libptyshim.so
# (built here from ptyshim.c), which lets SerialPort open a pty.
#   serialpair.sh --build   builds the shim and prints its path
#   serialpair.sh DIR [NAME1 NAME2]
#                           builds the shim, joins the ports and stays until it is stopped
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
dir=${1:?usage: serialpair.sh DIR [NAME1 NAME2] | --build}
end1=$dir/${2:-COM1}
end2=$dir/${3:-COM2}
mkdir -p "$dir"
rm -f "$end1" "$end2"
# a stop ends the script wherever it comes, also before the ports are up
trap 'kill $(jobs -p) 2>/dev/null; rm -f "$end1" "$end2"' EXIT
trap 'exit 143' INT TERM
socat pty,raw,echo=0,link="$end1" pty,raw,echo=0,link="$end2" &
socat_pid=$!
while [ ! -e "$end1" ] || [ ! -e "$end2" ]; do sleep 0.05; done
# Holding both ends open keeps the pair alive while the programs close and open their ports.
exec 3<>"$end1" 4<>"$end2"
echo "serial pair: $end1 <-> $end2"
wait $socat_pid
