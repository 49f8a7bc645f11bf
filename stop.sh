#!/usr/bin/env bash
# Stops the processes that start.sh recorded, by their ids.
cd "$(dirname "$0")/.run" 2>/dev/null || exit 0
for name in nginx fcgi db; do
    if [ -f $name.pid ]; then
        kill "$(cat $name.pid)" 2>/dev/null
        rm -f $name.pid
    fi
done
