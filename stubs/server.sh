#!/bin/sh
# Stand-in for a supervised game server: takes "-c CONF", appends a line to the log file that
# LogsDir and LogFile in CONF name, then waits until it is killed.
[ "$1" = "-c" ] && [ -f "$2" ] || { echo "usage: $0 -c CONF" >&2; exit 1; }
value() { sed -n "s/^[[:space:]]*$1[[:space:]]*=[[:space:]]*\"\{0,1\}\([^\"]*\)\"\{0,1\}[[:space:]]*\$/\1/Ip" "$2" | tail -n 1; }
dir=$(value LogsDir "$2")
dir=${dir:-.}
mkdir -p "$dir"
echo "$(date '+%Y-%m-%d %H:%M:%S') Server started: -c $2" >> "$dir/$(value LogFile "$2")"
exec sleep infinity
