#!/bin/sh
# Stand-in for the cash drawer's serial line (not the project's own code). Runs a command with a
# socat pseudo-terminal pair: the program writes to the end named DRAWER_PORT (settings.ini:
# DRUCKER/CashDrawComp, default /tmp/kassenlade) and what reaches the drawer's end is appended to
# DRAWER_LOG (default DRAWER_PORT.bin). libptyshim.so, preloaded from the folder of the .exe in
# the command, answers the modem-line ioctls that Mono's SerialPort needs. It also sets
# MONO_IOMAP=all. Usage: stubs/serial/drawer.sh mono PROGRAM.exe ARGS...
export DRAWER_PORT="${DRAWER_PORT:-/tmp/kassenlade}"
export DRAWER_LOG="${DRAWER_LOG:-$DRAWER_PORT.bin}"
export MONO_IOMAP=all
for arg; do case "$arg" in *.exe) bin=$(cd "$(dirname "$arg")" && pwd);; esac; done
rm -f "$DRAWER_PORT" "$DRAWER_PORT.far"
socat pty,raw,echo=0,link="$DRAWER_PORT" pty,raw,echo=0,link="$DRAWER_PORT.far" &
socat_pid=$!
while [ ! -e "$DRAWER_PORT.far" ]; do sleep 0.1; done
cat "$DRAWER_PORT.far" >> "$DRAWER_LOG" &
cat_pid=$!
LD_PRELOAD="$bin/libptyshim.so" "$@"
status=$?
sleep 0.2
kill $cat_pid $socat_pid 2>/dev/null
exit $status
