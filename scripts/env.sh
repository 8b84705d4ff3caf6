# Shared settings for the scripts: the culture and path mapping the program needs under Mono, and
# an X display: the one set when it answers, else an Xvfb of our own on a free display number,
# which is kept in /tmp/cloudservice-xvfb.display for the next script.
export LANG=pt_BR.UTF-8 MONO_IOMAP=all
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
if ! xdpyinfo >/dev/null 2>&1; then
  XVFB_FILE=/tmp/cloudservice-xvfb.display
  export DISPLAY=":$(cat "$XVFB_FILE" 2>/dev/null)"
  if ! xdpyinfo >/dev/null 2>&1; then
    : >"$XVFB_FILE"
    (Xvfb -displayfd 3 -screen 0 1024x768x24 -nolisten tcp 3>"$XVFB_FILE" >/tmp/cloudservice-xvfb.log 2>&1 &)
    for _ in $(seq 100); do [ -s "$XVFB_FILE" ] && break; sleep 0.1; done
    export DISPLAY=":$(cat "$XVFB_FILE")"
    xdpyinfo >/dev/null 2>&1 || { echo "Xvfb did not start:"; cat /tmp/cloudservice-xvfb.log; } >&2
  fi
fi
