#!/usr/bin/env bash
# Runs OnBoard against the DevUnit42 board stand-in. Builds the program, the board and the
# adapter stand-in (adapter.so), starts the board on /dev/ttyUSB0 (its flash file persists), then
# runs mono OnBoard.exe with LD_PRELOAD=adapter.so in a private mount namespace where /dev/null
# stands over each /dev/ttyS* (this machine's console), under Xvfb when DISPLAY is unset.
# Usage, as root (the link in /dev, unshare and mount need it):
#   bash stubs/start.sh [--usbv2] [--flash FILE]   the program; the board answers as a USB V2 unit
#   bash stubs/start.sh --test                      builds and runs the tests the same way
set -e
[ -n "$DISPLAY" ] || exec xvfb-run -a -s "-screen 0 1024x768x24" bash "$0" "$@"
usbv2= test=
flash=${TMPDIR:-/tmp}/DevUnit42.flash
while [ $# -gt 0 ]; do
  case "$1" in
    --usbv2) usbv2=--usbv2 ;;
    --flash) flash=$(realpath -m "$2"); shift ;;
    --test) test=1 ;;
  esac
  shift
done
cd "$(dirname "$0")/.."
dotnet build -nologo -v q stubs/DevUnit42
dotnet build -nologo -v q "$([ -n "$test" ] && echo tests/OnBoard.Tests || echo src)"
gcc -shared -fPIC -o stubs/adapter.so stubs/adapter.c -ldl
adapter=$PWD/stubs/adapter.so
isolated() {
  LD_PRELOAD=$adapter unshare --mount --propagation private sh -c \
    'for t in /dev/ttyS*; do mount --bind /dev/null "$t"; done; exec "$@"' sh "$@"
}
if [ -n "$test" ]; then
  packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
  isolated mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/OnBoard.Tests/bin/Debug/net48/OnBoard.Tests.dll -parallel none
  exit
fi
# The board ends, and removes its link, when its standard input (fd 3 here) closes.
exec 3> >(exec mono stubs/DevUnit42/bin/Debug/net48/DevUnit42.exe $usbv2 --flash "$flash")
board=$!
echo "DevUnit42 flash file: $flash"
until [ -L /dev/ttyUSB0 ]; do sleep 0.2; done
status=0
(cd src/bin/Debug/net48 && isolated mono OnBoard.exe 3>&-) || status=$?
exec 3>&-
wait $board
exit $status
