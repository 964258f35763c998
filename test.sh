#!/bin/bash
# Builds the stand-ins, the program and its tests, then runs every test under mono on a virtual
# display. The tests start the stand-in daemon themselves, on 4803 among others: keep it free.
set -e
cd "$(dirname "$0")"
make -s -C stubs
dotnet build tests -nologo -v q
export LD_LIBRARY_PATH=$PWD/stubs SPREADD=$PWD/stubs/spreadd
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/bin/Debug/net48/WindowsApplication1.Tests.dll
