#!/usr/bin/env bash
# Starts CalleBex under Xvfb at a phone's screen size: ./start.sh [WIDTHxHEIGHT] (240x320 by default)
set -euo pipefail
cd "$(dirname "$0")"
python3 stubs/weather/weather.py 8086 2>/dev/null &
trap 'kill $!' EXIT
export MONO_IOMAP=all PATH="$PWD/stubs/windows:$PATH" http_proxy=http://127.0.0.1:8086/
# evilwm stands in for the phone's shell in closing a window (Ctrl+Alt+Escape).
xvfb-run -n 99 -s "-ac -screen 0 ${1:-240x320}x24" sh -c 'evilwm -bw 0 & mono out/CalleBex.exe'
