#!/usr/bin/env bash
# Builds DdeDataApp with its stand-ins and its tests, then runs the tests.
# Run it as: MONO_IOMAP=all xvfb-run -a bash build.sh
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/DdeDataApp.Tests
gcc -shared -fPIC -O2 -Wall -o src/bin/Debug/net48/libuser32.so stubs/user32/user32.c -lpthread
cp src/bin/Debug/net48/libuser32.so tests/DdeDataApp.Tests/bin/Debug/net48/
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
mono "$packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe" tests/DdeDataApp.Tests/bin/Debug/net48/DdeDataApp.Tests.dll --noresult
