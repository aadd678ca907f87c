#!/usr/bin/env bash
# Builds the Win32 stand-in, the Mono start and the VB projects.
#   ./build.sh               build
#   ./build.sh test          build and run the tests
#   ./build.sh example ARGS  build and start the example (ARGS: files to save, *.emf / *.eps)
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
out=$root/build
mkdir -p "$root/stubs/bin" "$out"
gcc -O2 -Wall -fPIC -shared -o "$root/stubs/bin/libemfwin32.so" "$root/stubs/win32.c" \
    -l:libgdiplus.so.0 -lX11 -lpthread -lm
gcc -O2 -Wall -no-pie -o "$root/stubs/bin/monohost" "$root/stubs/monohost.c" $(pkg-config --cflags --libs mono-2)

run() {   # runs a .NET program under the Mono start, on Xvfb where there is no display
    export LD_LIBRARY_PATH="$root/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all
    if [ -z "${DISPLAY:-}" ]; then
        xvfb-run -a -s "-screen 0 1024x768x24" "$root/stubs/bin/monohost" "$@"
    else
        "$root/stubs/bin/monohost" "$@"
    fi
}

case "${1:-build}" in
build)
    dotnet build "$root/src/EmfBoxControl.vbproj" -nologo -v q -o "$out/src" ;;
test)
    dotnet build "$root/tests/EmfBoxControl.Tests.vbproj" -nologo -v q -o "$out/tests"
    runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
    run "$runner" "$out/tests/EmfBoxControl.Tests.exe" -parallel none -noshadow ;;
example)
    shift
    dotnet build "$root/example/EmfBoxExample.vbproj" -nologo -v q -o "$out/example"
    run "$out/example/EmfBoxExample.exe" "$@" ;;
*)
    echo "usage: $0 [build|test|example ARGS]" >&2; exit 2 ;;
esac
