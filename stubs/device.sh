#!/bin/bash
# Stand-in for the invoice printer / cash drawer on a serial port: a pseudo-terminal linked at LINK.
# Usage: bash stubs/device.sh LINK STATUSBYTE OUTFILE   (e.g. /tmp/COM7 08 /tmp/out.bin; bit 3 set = fault)
# Sends the one status byte to the client when it opens the port, appends every byte it receives to
# OUTFILE (raw), and ends when the client closes the port (one run, one client).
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
exec socat PTY,link="$1",raw,echo=0,wait-slave SYSTEM:'exec bash "$DEVICE_SELF" --serve'
