#!/usr/bin/env bash
# Starts O3Touch as on the phone: builds if needed, lays the run folder (kept between starts:
# O3Touch/XmlData with the program's data, Phone with the stand-in phone's data), and runs the
# program with Mono on $DISPLAY, or on a new Xvfb display of 240x320 when none is given.
set -e
root=$(cd "$(dirname "$0")" && pwd)
run=${O3TOUCH_RUN:-$root/run}
exe=$root/src/bin/Release/net48/O3Touch.exe
if [ ! -f "$exe" ] || [ -n "$(find "$root/src" "$root/stubs" \( -name bin -o -name obj \) -prune -o \( -name '*.vb' -o -name '*.vbproj' -o -name '*.resx' -o -path "$root/src/Resources/*" \) -newer "$exe" -print -quit)" ]; then
  dotnet build "$root/O3Touch.slnx" -c Release -nologo -v q
fi
mkdir -p "$run/O3Touch/XmlData" "$run/Phone"
cp -n "$root"/src/XmlData/*.xml "$run/O3Touch/XmlData/"
cp -rn "$root"/stubs/PhoneData/. "$run/Phone/"
cp "$root"/src/bin/Release/net48/*.exe "$root"/src/bin/Release/net48/*.dll "$run/"
cp "$root"/stubs/Cprog/bin/Release/net48/Cprog.exe "$root"/stubs/tmail/bin/Release/net48/tmail.exe "$run/"
if [ -z "$DISPLAY" ]; then
  export DISPLAY=:${O3TOUCH_DISPLAY:-42}
  Xvfb "$DISPLAY" -screen 0 240x320x24 -nolisten tcp >/dev/null 2>&1 &
  trap 'kill $!' EXIT
  sleep 1
fi
cd "$run"
MONO_IOMAP=all O3TOUCH_PHONE="$run/Phone" mono O3Touch.exe
