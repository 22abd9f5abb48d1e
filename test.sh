#!/usr/bin/env bash
# Builds the library, the stand-ins and the tests, starts the stand-ins, runs the tests under Mono
# (Spanish culture, as the library's callers run), and stops the stand-ins.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/ApiRes2.Tests -nologo -v q
export LANG=es_ES.UTF-8 MONO_IOMAP=all
datos=$(mktemp -d)
source stubs/iniciar.sh src/sql/schema.sql
export TMPDIR="$datos"
# Without an AppDomain of its own the runner is the entry assembly, whose config Mono's settings read.
bin=tests/ApiRes2.Tests/bin/Debug/net48
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48"
cp "$runner"/*.dll "$runner/xunit.console.exe" "$bin/"
cp "$bin/ApiRes2.Tests.dll.config" "$bin/xunit.console.exe.config"
mono "$bin/xunit.console.exe" "$bin/ApiRes2.Tests.dll" -noappdomain "$@"
