#!/usr/bin/env bash
# Builds the repository and starts its parts under Mono (see README.md).
#   bash run.sh test        build everything, then run every part's tests
#   bash run.sh example     the focuser driver's example with the focuser stand-in
set -eu
cd "$(dirname "$0")"
root=$PWD
xunit=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

build() {
    gcc -shared -fPIC -O2 -o stubs/serial/ptyshim.so stubs/serial/ptyshim.c -ldl
    dotnet build all.slnx -nologo -v q
}

# Runs mono with the pty shim and a display (Xvfb when there is no screen).
run_mono() {
    local display=()
    [ -n "${DISPLAY:-}" ] || display=(xvfb-run -a)
    MONO_IOMAP=all LD_PRELOAD=$root/stubs/serial/ptyshim.so "${display[@]}" mono "$@"
}

# Starts a device stand-in on a new serial line, for as long as this script runs.
line() {
    setsid bash stubs/serial/line.sh "$@" &
    trap "kill -- -$! 2>/dev/null" EXIT
    sleep 1
}

case "${1:-}" in
test)
    build
    run_mono "$xunit" 001_ASCOMFocusDreamPROII/tests/bin/Debug/net48/FocuserTests.dll
    ;;
example)
    build
    temp=${TMPDIR:-/tmp}/focuser.temp
    echo 20.0 >"$temp"
    echo "focuser stand-in: its temperature is read from $temp (echo 21.5 > $temp changes it)"
    line focuser "$temp"
    run_mono 001_ASCOMFocusDreamPROII/example/bin/Debug/net48/Example.exe
    ;;
*)
    sed -n '2,5p' "$0"
    exit 2
    ;;
esac
