#!/usr/bin/env bash
# Builds the library, the stand-ins and the tests, and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/ApiRes2.Tests -nologo -v q
export LANG=es_ES.UTF-8 MONO_IOMAP=all
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/ApiRes2.Tests/bin/Debug/net48/ApiRes2.Tests.dll
