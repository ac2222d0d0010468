#!/bin/bash
# Builds both programs, the sound-card stand-in and the tests, then runs the tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -c Release
gcc -Wall -shared -fPIC -o stubs/winmm/libwinmm.so stubs/winmm/winmm.c -lpthread -ldl
export MONO_IOMAP=all LD_LIBRARY_PATH="$PWD/stubs/winmm"
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    tests/bin/Release/net48/Tests.dll -noappdomain -parallel none -verbose
