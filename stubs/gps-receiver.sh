#!/usr/bin/env bash
# Stand-in for a GPS receiver: once a second, appends to FILE a $GPRMC sentence with a valid
# checksum and CRLF, built from the latitude, longitude and status it is given.
# Usage: gps-receiver.sh FILE LATITUDE N|S LONGITUDE E|W STATUS
#   e.g. gps-receiver.sh "$DIGIPS_SERIAL_DIR/COM2" 4807.038 N 01131.000 E A
file=$1 lat=$2 ns=$3 lon=$4 ew=$5 status=$6
while true; do
    body="GPRMC,$(date -u +%H%M%S),$status,$lat,$ns,$lon,$ew,000.0,000.0,$(date -u +%d%m%y),,"
    sum=0
    for ((i = 0; i < ${#body}; i++)); do
        printf -v c '%d' "'${body:i:1}"
        sum=$((sum ^ c))
    done
    printf '$%s*%02X\r\n' "$body" "$sum" >> "$file"
    sleep 1
done
