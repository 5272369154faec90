#!/usr/bin/env bash
# Starts the program (012_CalneFen) from the shared build folder, under Xvfb when no display is set.
set -euo pipefail
cd "$(dirname "$0")"
export VIC_RUN_DIR="${VIC_RUN_DIR:-/tmp/vic}"
. ./vicenv.sh
cd bin
if [ -n "${DISPLAY:-}" ]; then exec mono CalneFen.exe "$@"; else exec xvfb-run -a mono CalneFen.exe "$@"; fi
