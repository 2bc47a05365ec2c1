#!/bin/bash
# Stand-in for the invoice printer / cash drawer on a serial port: a pseudo-terminal linked at LINK.
# Usage: bash stubs/device.sh LINK STATUSBYTE OUTFILE   (e.g. /tmp/COM7 08 /tmp/out.bin; bit 3 set = fault)
# Puts the one status byte in the port for the first client that reads it, appends every byte it
# receives to OUTFILE (raw), and runs until killed (a client may open, write and close at once).
if [ "$1" = "--serve" ]; then
    printf "\\x$DEVICE_BYTE"
    exec cat >> "$DEVICE_OUT"
fi
if [ $# -ne 3 ] || ! [[ $2 =~ ^[0-9A-Fa-f]{2}$ ]]; then
    echo "Usage: bash device.sh LINK STATUSBYTE(2 hex digits) OUTFILE" >&2
    exit 2
fi
export DEVICE_SELF=$(realpath "$0") DEVICE_BYTE=$2 DEVICE_OUT=$(realpath -m "$3")
touch "$DEVICE_OUT" || exit 1
exec socat PTY,link="$1",raw,echo=0,ignoreeof SYSTEM:'exec bash "$DEVICE_SELF" --serve'
