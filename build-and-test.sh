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
# One runner process an assembly: Mono can crash loading several into one runner.
passed=0 failed=0
for tests in bin/*.Tests.dll; do
  rc=0; out=$(xvfb-run -a mono "$xunit" "$tests" -noshadow 2>&1) || rc=$?
  echo "$out"
  summary=$(echo "$out" | grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' | tail -1)
  read -r total errors fails skipped <<< "$(echo "$summary" | tr -dc '0-9 ,' | tr ',' ' ')"
  passed=$((passed + ${total:-0} - ${errors:-0} - ${fails:-0} - ${skipped:-0}))
  failed=$((failed + ${errors:-0} + ${fails:-0}))
  # A runner that failed with no failing test counted (a crash) counts as one failure.
  [ "$rc" -ne 0 ] && [ $((${errors:-0} + ${fails:-0})) -eq 0 ] && failed=$((failed + 1))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
