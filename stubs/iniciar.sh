# Sourced by test.sh and example/run.sh, with $datos set to a new folder and the SQL files to load as
# arguments: points the host names that the code names at this machine, builds and starts the SQL
# Server stand-in (its data in $datos/db) and the time-stamp stand-in, and stops both, removing
# $datos, when the caller exits.
SUDO=""; [ "$(id -u)" -eq 0 ] || SUDO=sudo
for host in db2.example db1.example dbhost.example ca.signfiles.com; do
  grep -q "[[:space:]]$host\b" /etc/hosts || echo "127.0.0.1 $host" | $SUDO tee -a /etc/hosts >/dev/null
done
for proyecto in stubs/SqlServer stubs/TSAServer; do dotnet build $proyecto -nologo -v q >/dev/null; done
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "$datos/db" "$@" > "$datos/sqlserver.log" 2>&1 &
servidor=$!
mono stubs/TSAServer/bin/Debug/net48/TSAServer.exe "$datos/tsa" > "$datos/tsa.log" 2>&1 &
sellador=$!
trap 'kill $servidor $sellador 2>/dev/null; rm -rf "$datos"' EXIT
until grep -q escuchando "$datos/sqlserver.log" && grep -q escuchando "$datos/tsa.log"; do kill -0 $servidor $sellador; sleep 0.2; done
