#!/bin/bash
# Starts and stops a stand-in for the real module (stubs/ZC3AO, not the real device) on a virtual
# null-modem cable: socat joins two pseudo-terminals, $ZC3AO_PORT (default /dev/ttyUSB0, a link in
# /dev needs root) for the program and /tmp/zc3ao for the module.
#
#   stubs/zc3ao.sh start [module args...]   e.g. start 2=2048   or   start addr=2 parity=Odd
#   stubs/zc3ao.sh stop
#
# Module args: addr=N (default 1), baud=N (38400), parity=None|Odd|Even (None), REGISTER=VALUE.
# start builds what is missing, restarts a running module, returns once the module has its port open; log in
# /tmp/zc3ao.log, pids in /tmp/zc3ao.pids.
# Mono's SerialPort cannot open a pty without the shim stubs/bin/libnullmodem.so (built by start):
# run the program and the tests as  LD_PRELOAD=$PWD/stubs/bin/libnullmodem.so mono ...
set -u
here=$(cd "$(dirname "$0")" && pwd)
shim=$here/bin/libnullmodem.so
exe=$here/ZC3AO/bin/Debug/net48/ZC3AO.exe
port=${ZC3AO_PORT:-/dev/ttyUSB0}
end=/tmp/zc3ao
pids=/tmp/zc3ao.pids
log=/tmp/zc3ao.log

# a process still running (a killed one may stay a zombie until its parent reaps it)
alive() { [ -r "/proc/$1/status" ] && ! grep -q '^State:.*Z' "/proc/$1/status"; }

fail() { echo "zc3ao.sh: $*" >&2; stop; exit 1; }

stop() {
    if [ -f "$pids" ]; then
        # kill only what start recorded, and only if it is still the same program
        for pid in $(cat "$pids"); do
            grep -qaE 'socat|ZC3AO' "/proc/$pid/cmdline" 2>/dev/null && kill "$pid" 2>/dev/null
        done
        for pid in $(cat "$pids"); do
            for _ in $(seq 50); do alive "$pid" || break; sleep 0.1; done
            alive "$pid" && kill -9 "$pid" 2>/dev/null
        done
        rm -f "$pids"
    fi
    # socat removes its links on exit; a killed one may leave them behind (links only, never a device)
    for l in "$port" "$end"; do [ -L "$l" ] && rm -f "$l"; done
    return 0
}

start() {
    stop
    if [ ! -f "$shim" ]; then
        mkdir -p "$here/bin"
        gcc -shared -fPIC -o "$shim" "$here/nullmodem.c" -ldl || fail "cannot build the shim"
    fi
    if [ ! -f "$exe" ]; then
        out=$(dotnet build "$here/ZC3AO/ZC3AO.vbproj" -nologo -v q 2>&1) || { echo "$out" >&2; fail "cannot build ZC3AO"; }
    fi
    [ -e "$port" ] && fail "$port exists and is not a link of ours"
    : > "$log"
    socat pty,raw,echo=0,link="$port" pty,raw,echo=0,link="$end" </dev/null >>"$log" 2>&1 &
    echo $! > "$pids"
    for _ in $(seq 50); do [ -e "$port" ] && [ -e "$end" ] && break; sleep 0.1; done
    [ -e "$port" ] && [ -e "$end" ] || fail "socat did not make $port and $end"
    LD_PRELOAD=$shim mono "$exe" "$end" "$@" </dev/null >>"$log" 2>&1 &
    echo $! >> "$pids"
    for _ in $(seq 300); do
        grep -q '^ready' "$log" && return 0
        alive $! || { cat "$log" >&2; fail "the module did not start"; }
        sleep 0.1
    done
    fail "the module did not get ready (see $log)"
}

case "${1:-}" in
    start) shift; start "$@" ;;
    stop) stop ;;
    *) echo "usage: $0 start [addr=N] [baud=N] [parity=None|Odd|Even] [REGISTER=VALUE ...] | stop" >&2; exit 2 ;;
esac
