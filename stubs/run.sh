#!/bin/bash
# Builds the emulator and the stand-ins in stubs/. "run.sh test" then runs the tests under Xvfb;
# plain "run.sh" starts the emulator against the stand-in controller on a pseudo-terminal linked
# as COM3 in run/ (pick COM3 from the port drop-down).
set -e
cd "$(dirname "$0")/.."
mkdir -p run "$HOME/Pictures"
gcc -shared -fPIC -O2 -o run/libptyioctl.so stubs/ptyioctl.c -ldl
gcc -shared -fPIC -O2 -o run/libuser32.so stubs/user32.c
stubs=("LD_PRELOAD=$PWD/run/libptyioctl.so" "LD_LIBRARY_PATH=$PWD/run")
if [ "$1" = test ]; then
    env "${stubs[@]}" xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test tests
    exit
fi
dotnet build src -v q -nologo
dotnet build stubs/Launcher -v q -nologo
dotnet build stubs/Controller -v q -nologo
cd run
socat pty,raw,echo=0,link=COM3 EXEC:"mono ../stubs/Controller/bin/Debug/net48/Controller.exe ../stubs/pages" &
controller=$!
trap 'kill $controller' EXIT
sleep 1
env "${stubs[@]}" mono ../stubs/Launcher/bin/Debug/net48/Launcher.exe ../src/bin/Debug/net48/LocalPanelEmulator.exe
