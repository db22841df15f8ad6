#!/usr/bin/env bash
# Builds the stand-ins, the add-in, the host example and the tests, then runs the tests under Mono
# in a virtual display, as a new user (a fresh profile, so the add-in makes its own trial key).
set -e
cd "$(dirname "$0")"
dotnet build stubs/ExcelHost/ExcelHost.vbproj -nologo -v q
dotnet build tests/MelriMex.Tests.vbproj -nologo -v q
export MONO_IOMAP=all
HOME=$(mktemp -d) xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/MelriMex.Tests.dll
