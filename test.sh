#!/usr/bin/env bash
# Builds every part and runs all tests under Mono, with the Windows surroundings the code expects.
set -euo pipefail
cd "$(dirname "$0")"
export VIC_RUN_DIR="${VIC_RUN_DIR:-$(mktemp -d /tmp/vic.XXXX)}"
. ./vicenv.sh
dotnet build Backend.sln
xvfb-run -a dotnet test Backend.sln --no-build
