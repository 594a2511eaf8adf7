#!/usr/bin/env bash
# Builds the repository and starts its parts under Mono (see README.md).
#   bash run.sh test        build everything, then run every part's tests
#   bash run.sh example     the focuser driver's example with the focuser stand-in
#   bash run.sh bootloader  Bootloader PIC16f887 (Form1) with the PIC stand-in
#   bash run.sh firmware    Firmware Upload Programm (frmBootloader) with the AVR stand-in
set -eu
cd "$(dirname "$0")"
# Without a screen, everything runs on one Xvfb display, which stays up between programs
# (a reset after one program ends can refuse the next).
[ -n "${DISPLAY:-}" ] || exec xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" bash "$0" "$@"
root=$PWD
xunit=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

build() {
    gcc -shared -fPIC -O2 -o stubs/serial/ptyshim.so stubs/serial/ptyshim.c -ldl
    dotnet build all.slnx -nologo -v q
}

# Runs mono with the pty shim.
run_mono() {
    MONO_IOMAP=all LD_PRELOAD=$root/stubs/serial/ptyshim.so mono "$@"
}

# Blank (silent) wavs at the paths that Form1.Sounds names, under the folder $1.
sounds() {
    local f
    for f in C:/Windows/Media/chimes.wav "P:/Documentos/Visual Studio 2013/Projects/Bootloader/Bootloader/"{hexload,HexSend}.wav \
        P:/Musica/verAmor.wav; do
        mkdir -p "$1/$(dirname "$f")"
        python3 -c 'import sys, wave; w = wave.open(sys.argv[1], "wb"); w.setparams((1, 1, 8000, 0, "NONE", "")); w.writeframes(b"\x80" * 8)' "$1/$f"
    done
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
    sounds 002_Bootloader/tests/bin/Debug/net48
    cd 002_Bootloader/tests/bin/Debug/net48
    run_mono "$xunit" "$root"/001_ASCOMFocusDreamPROII/tests/bin/Debug/net48/FocuserTests.dll -noappdomain
    run_mono "$xunit" BootloaderTests.dll -noappdomain -parallel none
    ;;
example)
    build
    temp=${TMPDIR:-/tmp}/focuser.temp
    echo 20.0 >"$temp"
    echo "focuser stand-in: its temperature is read from $temp (echo 21.5 > $temp changes it)"
    line focuser "$temp"
    run_mono 001_ASCOMFocusDreamPROII/example/bin/Debug/net48/Example.exe
    ;;
bootloader)
    build
    sounds 002_Bootloader/src/bin/Debug/net48
    line pic
    cd 002_Bootloader/src/bin/Debug/net48
    run_mono Bootloader.exe
    ;;
firmware)
    build
    flash=${TMPDIR:-/tmp}/avr.flash
    echo "AVR stand-in: password bootloader, flash kept in $flash"
    line avr bootloader "$flash"
    run_mono 002_Bootloader/FirmwareUpload/bin/Debug/net48/FirmwareUpload.exe
    ;;
*)
    sed -n '2,7p' "$0"
    exit 2
    ;;
esac
