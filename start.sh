#!/bin/bash
# Builds the stand-ins and the program, starts the stand-in daemon when none listens on 4803,
# then opens the program's window. Run it again for another window.
set -e
cd "$(dirname "$0")"
make -s -C stubs
dotnet build src -nologo -v q
(exec 3<>/dev/tcp/127.0.0.1/4803) 2>/dev/null || { stubs/spreadd & sleep 0.5; }
LD_LIBRARY_PATH=$PWD/stubs exec mono src/bin/Debug/net48/WindowsApplication1.exe
