#!/usr/bin/env bash
# Builds everything and runs all the tests under Mono. Each test starts the stand-ins of stubs/ it
# needs; a window needs a display, so the tests run under xvfb-run.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build PrivaRia.sln -c Release -nologo -v quiet
runner="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/PrivaRia.Tests/bin/Release/net48/PrivaRia.Tests.dll -parallel none "$@"
