#!/bin/bash
# Starts the emulator against the stand-in controller on a pseudo-terminal linked as COM3 in
# run/ (see README). Pick COM3 from the port drop-down.
set -e
cd "$(dirname "$0")/.."
dotnet build src -v q -nologo
dotnet build stubs/Launcher -v q -nologo
dotnet build stubs/Controller -v q -nologo
mkdir -p run "$HOME/Pictures"
gcc -shared -fPIC -O2 -o run/libptyioctl.so stubs/ptyioctl.c -ldl
gcc -shared -fPIC -O2 -o run/libuser32.so stubs/user32.c
cd run
socat pty,raw,echo=0,link=COM3 EXEC:"mono ../stubs/Controller/bin/Debug/net48/Controller.exe ../stubs/pages" &
controller=$!
trap 'kill $controller' EXIT
sleep 1
LD_PRELOAD="$PWD/libptyioctl.so" LD_LIBRARY_PATH="$PWD" MONO_IOMAP=all \
    mono ../stubs/Launcher/bin/Debug/net48/Launcher.exe ../src/bin/Debug/net48/LocalPanelEmulator.exe
