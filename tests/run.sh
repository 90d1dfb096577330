#!/usr/bin/env bash
# The test command: builds the solution, then runs the tests under Mono with a display (xvfb-run
# where there is none) and with the registry, HKLM and HKCU, in a temporary folder of their own.
# The tests' SQL Server stand-in and folder lie in that folder too; both go when the command ends.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build AUPOptimizer.sln -nologo
tmp=$(mktemp -d)
trap 'pkill -f -- "$tmp/" || true; rm -rf "$tmp"' EXIT
export NUGET_PACKAGES=${NUGET_PACKAGES:-$HOME/.nuget/packages} DOTNET_CLI_HOME=${DOTNET_CLI_HOME:-$HOME}
export HOME=$tmp TMPDIR=$tmp MONO_REGISTRY_PATH=$tmp/registry MONO_IOMAP=all
run=(dotnet test AUPOptimizer.sln --no-build)
[ -n "${DISPLAY:-}" ] || run=(xvfb-run -a "${run[@]}")
"${run[@]}"
