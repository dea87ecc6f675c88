#!/usr/bin/env bash
# Runs a command on a new Xvfb display. The display number is one that no lock file and no socket
# (a file or an abstract one, which other programs on the machine may hold) uses; the display needs
# no X authority file, and it is checked with xdpyinfo, on its local socket and else on loopback TCP,
# before the command starts.
set -u
for n in $(seq 99 199); do
  [ -e /tmp/.X$n-lock ] || [ -e /tmp/.X11-unix/X$n ] || grep -q "/tmp/.X11-unix/X$n\$" /proc/net/unix && continue
  Xvfb :$n -screen 0 1280x1024x24 -listen tcp >/tmp/xvfb-$n.log 2>&1 &
  pid=$!
  for i in $(seq 1 50); do
    kill -0 $pid 2>/dev/null || break
    for display in :$n 127.0.0.1:$n; do
      if xdpyinfo -display $display >/dev/null 2>&1; then
        echo "xvfb.sh: DISPLAY=$display" >&2
        trap "kill $pid" EXIT
        DISPLAY=$display "$@"
        exit $?
      fi
    done
    sleep 0.2
  done
  kill $pid 2>/dev/null; cat /tmp/xvfb-$n.log >&2
done
echo "xvfb.sh: no display could be started" >&2
exit 1
