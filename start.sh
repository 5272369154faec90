#!/usr/bin/env bash
# Starts the program (012_CalneFen) from the shared build folder, under Xvfb when no display is set.
set -euo pipefail
cd "$(dirname "$0")"
export VIC_RUN_DIR="${VIC_RUN_DIR:-/tmp/vic}"
mkdir -p "$VIC_RUN_DIR/temp" "$VIC_RUN_DIR/windir" "$VIC_RUN_DIR/localappdata" "$VIC_RUN_DIR/events" "$VIC_RUN_DIR/devices"
export MONO_IOMAP=all TEMP="$VIC_RUN_DIR/temp" temp="$VIC_RUN_DIR/temp" windir="$VIC_RUN_DIR/windir" \
  LocalAppData="$VIC_RUN_DIR/localappdata" MONO_EVENTLOG_TYPE="local:$VIC_RUN_DIR/events" \
  VIC_DEVICE_DIR="${VIC_DEVICE_DIR:-$VIC_RUN_DIR/devices}" PATH="$PWD/stubs:$PATH"
cd bin
if [ -n "${DISPLAY:-}" ]; then exec mono CalneFen.exe "$@"; else exec xvfb-run -a mono CalneFen.exe "$@"; fi
