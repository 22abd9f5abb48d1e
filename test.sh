#!/usr/bin/env bash
# Builds the library, the stand-ins and the tests, starts the stand-ins, runs the tests under Mono
# (Spanish culture, as the library's callers run), and stops the stand-ins.
set -euo pipefail
cd "$(dirname "$0")"
SUDO=""; [ "$(id -u)" -eq 0 ] || SUDO=sudo
grep -q "dbhost.example" /etc/hosts || echo "127.0.0.1 db2.example db1.example dbhost.example" | $SUDO tee -a /etc/hosts >/dev/null
dotnet build tests/ApiRes2.Tests -nologo -v q
dotnet build stubs/SqlServer -nologo -v q
export LANG=es_ES.UTF-8 MONO_IOMAP=all
datos=$(mktemp -d)
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$datos/db" src/sql/schema.sql > "$datos/sqlserver.log" 2>&1 &
servidor=$!
trap 'kill $servidor 2>/dev/null; rm -rf "$datos"' EXIT
export TMPDIR="$datos"
until grep -q escuchando "$datos/sqlserver.log"; do kill -0 $servidor; sleep 0.2; done
# Without an AppDomain of its own the runner is the entry assembly, whose config Mono's settings read.
bin=tests/ApiRes2.Tests/bin/Debug/net48
cp "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/*.dll "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe "$bin/"
cp "$bin/ApiRes2.Tests.dll.config" "$bin/xunit.console.exe.config"
mono "$bin/xunit.console.exe" "$bin/ApiRes2.Tests.dll" -noappdomain "$@"
