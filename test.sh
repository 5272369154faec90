#!/usr/bin/env bash
# Builds every part and runs all tests under Mono, with the Windows surroundings the code expects.
set -euo pipefail
cd "$(dirname "$0")"
export VIC_RUN_DIR="${VIC_RUN_DIR:-$(mktemp -d /tmp/vic.XXXX)}"
. ./vicenv.sh
dotnet build Backend.sln
# -noreset: Xvfb resets when its last client leaves, and a test process that opens the display
# meanwhile gets no window (test processes come and go, so that happens now and then).
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test Backend.sln --no-build
