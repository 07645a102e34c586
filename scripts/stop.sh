#!/usr/bin/env bash
# Stops what scripts/start.sh started: the processes named by the pid files in run/.
cd "$(dirname "$0")/../run" 2>/dev/null || exit 0
for name in nginx fastcgi licensing mysqld; do
  [ -f $name.pid ] || continue
  pid=$(cat $name.pid)
  kill "$pid" 2>/dev/null && for i in $(seq 100); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
  rm -f $name.pid
done
