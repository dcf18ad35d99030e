#!/bin/sh
# Builds the tool, its VB tests and the C# check programs, then runs each under Mono and Xvfb
# from the repository root. Fails if any build or run fails.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
# Mono loads the tool's types before a check's AssemblyResolve handler is registered.
export MONO_PATH="$PWD/build"
dotnet build 012_485BurningTool/src/485BurningTool.vbproj -nologo -v q
dotnet build 012_485BurningTool/tests/485BurningTool.Tests/485BurningTool.Tests.vbproj -nologo -v q
# The bootloader device and network bridge stand-ins, and the shim that lets Mono's SerialPort
# open a socat pty.
dotnet build stubs/BootloaderDevice/BootloaderDevice.vbproj -nologo -v q
dotnet build stubs/UdpBridge/UdpBridge.vbproj -nologo -v q
gcc -shared -fPIC -o stubs/ptyserial/ptyserial.so stubs/ptyserial/ptyserial.c -ldl
for project in 0*_part/src/*.csproj; do
  dotnet build "$project" -nologo -v q
done
mkdir -p obj

run() {
  echo "== $1"
  timeout 300 xvfb-run -a -s "-screen 0 1400x900x24" mono --debug "$@"
}

(cd 012_485BurningTool/tests/485BurningTool.Tests/bin/Debug/net48 && LD_PRELOAD="$OLDPWD/stubs/ptyserial/ptyserial.so" run ./485BurningTool.Tests.exe)

# Checks that pass on Mono today; the others are listed in the README.
for check in 001_part/src/bin/Debug/net48/ResponsiveLayoutChecks.exe \
             006_part/src/bin/Debug/net48/LogAuditChecks.exe \
             010_part/src/bin/Debug/net48/Checks.exe; do
  run "$check"
done

# LayoutSnapshot writes the main window's controls to obj/layout-snapshot.json.
rm -f obj/layout-snapshot.json
run 014_part/src/bin/Debug/net48/LayoutSnapshot.exe
[ -s obj/layout-snapshot.json ]

# WorkspacePreview shows the window until it is closed: it passes if it is still up after 20 s.
echo "== WorkspacePreview"
status=0
timeout 20 xvfb-run -a -s "-screen 0 1400x900x24" mono --debug 015_part/src/bin/Debug/net48/WorkspacePreview.exe || status=$?
[ "$status" = 124 ]
echo "All tests passed."
