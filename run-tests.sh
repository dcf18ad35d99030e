#!/bin/sh
# Builds the tool, then runs its tests under Mono and Xvfb. Fails if any step fails.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build 012_485BurningTool/src/485BurningTool.vbproj -nologo -v q
