#!/usr/bin/env bash
# Builds everything into bin/ (the native stand-ins in stubs/ with gcc, then the solution)
# and runs every test under Mono and Xvfb.
set -e
cd "$(dirname "$0")"
mkdir -p bin
# stubs/*/libNAME.c -> bin/libNAME.so (a Windows DLL stand-in); any other stubs/*/NAME.c -> bin/NAME.exe
for c in stubs/*/*.c; do
  [ -e "$c" ] || continue
  name=$(basename "$c" .c)
  case "$name" in
    lib*) gcc -O2 -Wall -shared -fPIC -o "bin/$name.so" "$c" -lX11 -lrt -lpthread ;;
    *)    gcc -O2 -Wall -o "bin/$name.exe" "$c" ;;
  esac
done
dotnet build GoingTools.sln
xunit=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
# The tests run in a fresh HOME, where Mono keeps the user's registry and data folders.
export HOME=$(mktemp -d) MONO_IOMAP=all
xvfb-run -a mono "$xunit" bin/*.Tests.dll -noshadow
