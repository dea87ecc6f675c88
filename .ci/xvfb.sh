#!/usr/bin/env bash
# Runs a command on a new Xvfb display. The display number is one that no lock file and no socket
# (a file or an abstract one, which other programs on the machine may hold) uses, and the display is
# checked with xdpyinfo before the command starts; it needs no X authority file.
set -u
for n in $(seq 99 199); do
  [ -e /tmp/.X$n-lock ] || [ -e /tmp/.X11-unix/X$n ] || grep -q "/tmp/.X11-unix/X$n\$" /proc/net/unix && continue
  Xvfb :$n -screen 0 1280x1024x24 -nolisten tcp >/tmp/xvfb-$n.log 2>&1 &
  pid=$!
  for i in $(seq 1 50); do
    kill -0 $pid 2>/dev/null || break
    if xdpyinfo -display :$n >/dev/null 2>&1; then
      trap "kill $pid" EXIT
      DISPLAY=:$n "$@"
      exit $?
    fi
    sleep 0.2
  done
  kill $pid 2>/dev/null; cat /tmp/xvfb-$n.log >&2
done
echo "xvfb.sh: no display could be started" >&2
exit 1
