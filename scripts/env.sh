# Shared settings for the scripts: the culture and path mapping the program needs under Mono, and
# an X display (Xvfb on :99 when none is set).
export LANG=pt_BR.UTF-8 MONO_IOMAP=all
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:99
  if ! xdpyinfo >/dev/null 2>&1 && ! [ -e /tmp/.X11-unix/X99 ]; then
    (Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &)
    sleep 1
  fi
fi
