# Sourced by test.sh and start.sh: the Windows surroundings the code expects, under $VIC_RUN_DIR.
mkdir -p "$VIC_RUN_DIR/temp" "$VIC_RUN_DIR/windir" "$VIC_RUN_DIR/localappdata" "$VIC_RUN_DIR/events" "$VIC_RUN_DIR/devices"
export MONO_IOMAP=all TEMP="$VIC_RUN_DIR/temp" temp="$VIC_RUN_DIR/temp" windir="$VIC_RUN_DIR/windir" \
  LocalAppData="$VIC_RUN_DIR/localappdata" MONO_EVENTLOG_TYPE="local:$VIC_RUN_DIR/events" \
  VIC_DEVICE_DIR="${VIC_DEVICE_DIR:-$VIC_RUN_DIR/devices}" PATH="$PWD/stubs:$PATH"
