#!/usr/bin/env bash
# Builds the program and its stand-ins, links a pty pair (/dev/ttyUSB0 for the program, the board
# end for the board stand-in), then starts the board stand-in and the program: ./run.sh
# With "test" it runs the tests instead, which bring their own board stand-in: ./run.sh test
set -e
cd "$(dirname "$0")"
mkdir -p stubs/bin
gcc -shared -fPIC -o stubs/bin/libadvapi32.so stubs/advapi32.c
gcc -shared -fPIC -o stubs/bin/libptyshim.so stubs/ptyshim.c -ldl
export LD_LIBRARY_PATH="$PWD/stubs/bin" MONO_IOMAP=all WUXGASW_BOARD=/tmp/wuxgasw-board
rm -f /dev/ttyUSB0 $WUXGASW_BOARD
socat pty,raw,echo=0,link=/dev/ttyUSB0 pty,raw,echo=0,link=$WUXGASW_BOARD &
pids=$!
trap 'kill $pids 2>/dev/null' EXIT
while [ ! -e /dev/ttyUSB0 ] || [ ! -e $WUXGASW_BOARD ]; do sleep 0.1; done
export LD_PRELOAD="$PWD/stubs/bin/libptyshim.so"
if [ "$1" = test ]; then
    dotnet test tests --logger "console;verbosity=normal" "${@:2}"
else
    dotnet build -v q src && dotnet build -v q stubs/Board
    mono stubs/Board/bin/Debug/net48/Board.exe $WUXGASW_BOARD &
    pids="$pids $!"
    mono src/bin/Debug/net48/WUXGASW.exe
fi
