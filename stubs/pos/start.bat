#!/bin/sh
# Stand-in for the POS program's start.bat: notes each start in starts.log, then runs for a while
# under a command line that holds "<its folder>\unicentaopos.jar", as the POS program's java does.
folder=$(dirname "$0")
date >> "$folder/starts.log"
exec sh -c 'for i in $(seq 600); do sleep 1; done' "$folder\\unicentaopos.jar"
