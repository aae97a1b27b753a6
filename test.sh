#!/usr/bin/env bash
# Builds the program, its stand-ins and tests, and runs the tests with Mono in an Xvfb display of
# 240x320, the phone's screen.
set -e
cd "$(dirname "$0")"
dotnet build O3Touch.slnx -nologo -v q
MONO_IOMAP=all xvfb-run -a -s "-screen 0 240x320x24 -nolisten tcp" dotnet test tests/O3Touch.Tests --no-build -nologo
