#!/usr/bin/env bash
# Builds and starts the FIM Portal host on an input file; writes the rendered form to the HTML file named second.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
input=$(realpath "$1")
html=$(realpath -m "${2:-form.html}")
dotnet build "$here/PortalHost" -v q -nologo -clp:ErrorsOnly >/dev/null || dotnet build "$here/PortalHost" -v q >&2
mkdir -p "${FIM_FOLDER:-$here/../run}"
cd "${FIM_FOLDER:-$here/../run}"
exec bash "$here/../stubs/with-standins.sh" mono "$here/PortalHost/bin/Debug/net48/PortalHost.exe" "$input" "$html"
