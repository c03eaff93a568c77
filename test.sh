#!/usr/bin/env bash
# Builds the whole solution (the native stand-ins in stubs/ included) and runs every test under Mono.
set -euo pipefail
cd "$(dirname "$0")"
export PATH="$PWD/stubs/cmd:$PATH"
export MONO_IOMAP=all
dotnet build BELSAZOScarf.sln
dotnet test BELSAZOScarf.sln --no-build
