#!/usr/bin/env bash
# Builds the library, the stand-ins and the tests, starts the stand-ins, runs the tests under Mono
# (Spanish culture, as the library's callers run), and stops the stand-ins.
set -euo pipefail
cd "$(dirname "$0")"
SUDO=""; [ "$(id -u)" -eq 0 ] || SUDO=sudo
for host in db2.example db1.example dbhost.example ca.signfiles.com; do
  grep -q "[[:space:]]$host\b" /etc/hosts || echo "127.0.0.1 $host" | $SUDO tee -a /etc/hosts >/dev/null
done
dotnet build tests/ApiRes2.Tests -nologo -v q
dotnet build stubs/SqlServer -nologo -v q
dotnet build stubs/TSAServer -nologo -v q
export LANG=es_ES.UTF-8 MONO_IOMAP=all
datos=$(mktemp -d)
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$datos/db" src/sql/schema.sql > "$datos/sqlserver.log" 2>&1 &
servidor=$!
mono stubs/TSAServer/bin/Debug/net48/TSAServer.exe "$datos/tsa" > "$datos/tsa.log" 2>&1 &
sellador=$!
trap 'kill $servidor $sellador 2>/dev/null; rm -rf "$datos"' EXIT
export TMPDIR="$datos"
until grep -q escuchando "$datos/sqlserver.log" && grep -q escuchando "$datos/tsa.log"; do kill -0 $servidor $sellador; sleep 0.2; done
# Without an AppDomain of its own the runner is the entry assembly, whose config Mono's settings read.
bin=tests/ApiRes2.Tests/bin/Debug/net48
cp "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/*.dll "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe "$bin/"
cp "$bin/ApiRes2.Tests.dll.config" "$bin/xunit.console.exe.config"
mono "$bin/xunit.console.exe" "$bin/ApiRes2.Tests.dll" -noappdomain "$@"
