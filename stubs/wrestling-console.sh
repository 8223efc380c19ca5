#!/usr/bin/env bash
# Stand-in for the wrestling scoreboard console, a device that is not here.
# stubs/wrestling-console.sh PORT PACKET...: writes each PACKET to PORT as one packet: STX, its text, ETX.
port=$1
shift
for packet in "$@"; do
    printf '\002%s\003' "$packet" > "$port"
done
