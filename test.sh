#!/usr/bin/env bash
# Builds the whole solution (the native stand-ins in stubs/ included) and runs every test under Mono.
set -euo pipefail
cd "$(dirname "$0")"
export PATH="$PWD/stubs/cmd:$PATH"
export MONO_IOMAP=all
dotnet build BELSAZOScarf.sln
saida=$(mktemp)
trap 'rm -f "$saida"' EXIT
dotnet test BELSAZOScarf.sln --no-build | tee "$saida"
# one closing line for all the test projects
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\).*/\1 \2/p' "$saida" |
    awk '{ f += $1; p += $2 } END { printf "tests: %d passed, %d failed\n", p, f }'
