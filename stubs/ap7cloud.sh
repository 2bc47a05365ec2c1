#!/bin/bash
# Stand-in for the AP7 cloud licence service: a licence server stand-in, so it always refuses.
# Usage: bash stubs/ap7cloud.sh [port]   (default 3456; listens on 127.0.0.1 only; runs until killed)
# Each connection: reads one line (e.g. "AP7SCUST_CHK00AB123" CR LF) and answers
# <first 12 characters>99REFUSED CR LF, so that Mid(reply, 13, 2) is "99".
if [ "$1" = "--answer" ]; then
    IFS= read -r -t 10 lsLine
    lsLine=${lsLine%$'\r'}
    printf '%s99REFUSED\r\n' "${lsLine:0:12}"
    exit 0
fi
liPort=${1:-3456}
export AP7CLOUD_SELF=$(realpath "$0")
exec socat TCP-LISTEN:"$liPort",bind=127.0.0.1,reuseaddr,fork SYSTEM:'exec bash "$AP7CLOUD_SELF" --answer'
