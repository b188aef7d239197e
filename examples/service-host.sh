#!/usr/bin/env bash
# Builds and starts the FIM Service host on an input file; the working folder holds the C:\FIMProject\ files.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
input=$(realpath "$1")
dotnet build "$here/ServiceHost" -v q -nologo -clp:ErrorsOnly >/dev/null || dotnet build "$here/ServiceHost" -v q >&2
mkdir -p "${FIM_FOLDER:-$here/../run}"
cd "${FIM_FOLDER:-$here/../run}"
exec bash "$here/../stubs/with-standins.sh" mono "$here/ServiceHost/bin/Debug/net48/ServiceHost.exe" "$input"
