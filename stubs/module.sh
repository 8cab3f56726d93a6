#!/usr/bin/env bash
# Starts the module stand-in (stubs/Module) behind socat, in the foreground (start it with &):
#   stubs/module.sh /dev/ttyUSB0 <register-file> [--no-firmware]   on a pseudo-terminal linked at that name
#   stubs/module.sh 5025 <register-file>                             on 127.0.0.1:5025, one module a connection
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
exe="$here/Module/bin/Debug/net48/Module.exe"
[[ -f $exe ]] || dotnet build "$here/Module" >/dev/null
port="$1"
file="$(realpath "$2")"
shift 2
if [[ $port =~ ^[0-9]+$ ]]; then
  exec socat TCP-LISTEN:"$port",bind=127.0.0.1,reuseaddr,fork EXEC:"mono $exe $file $*"
else
  exec socat PTY,link="$port",raw,echo=0 EXEC:"mono $exe $file $*"
fi
