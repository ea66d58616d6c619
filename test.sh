#!/usr/bin/env bash
# Builds everything and runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Prisalia.sln -v q -nologo
export TEMP="${TEMP:-/tmp/prisalia-tests}" MONO_IOMAP=all
mkdir -p "$TEMP/home"
runner="$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe"
HOME="$TEMP/home" xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/Prisalia.Tests/bin/Debug/net48/Prisalia.Tests.dll -parallel none -noappdomain "$@"
