#!/usr/bin/env bash
# Builds every part into out/, then runs the tests under Xvfb: ./build.sh
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p out
gcc -shared -fPIC -O2 -Wall -o out/libcoredll.so stubs/coredll/coredll.c -lX11 -l:libgdiplus.so.0
# The names that Mono looks the phone's "coredll.dll", "Coredll" and "aygshell.dll" up by.
ln -sf libcoredll.so out/libCoredll.so
ln -sf libcoredll.so out/libaygshell.so
for project in CalleBex/src/CalleBex.vbproj MyPix/src/MyPix.vbproj HomeScreen/src/HomeScreen.csproj \
    Calendar/src/Calendar.vbproj JalneRex/example/Example.csproj tests/VB/Tests.vbproj tests/CSharp/Tests.csproj; do
  dotnet build -nologo -v q "$project"
done

export MONO_IOMAP=all LD_LIBRARY_PATH="$PWD/out" PATH="$PWD/stubs/windows:$PATH"
export MONO_REGISTRY_PATH="$(mktemp -d)"
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
python3 stubs/weather/weather.py 8087 2>/dev/null &
weather=$!
trap 'kill $weather || true; rm -rf "$MONO_REGISTRY_PATH"' EXIT
xvfb-run -a -s "-screen 0 240x320x24" mono "$runner" tests/VB/bin/CalleBex.Tests.dll -noshadow -notrait Screen=Landscape
xvfb-run -a -s "-screen 0 320x240x24" mono "$runner" tests/VB/bin/CalleBex.Tests.dll -noshadow -trait Screen=Landscape
http_proxy=http://127.0.0.1:8087/ xvfb-run -a -s "-screen 0 240x320x24" mono "$runner" tests/CSharp/bin/JalneRex.Tests.dll -noshadow
