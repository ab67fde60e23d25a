#!/bin/sh
# Starts the controller under Mono: builds it and the relay stand-in (with its preload library, which
# lets Mono open the stand-in's port), copies the Mono runtime under the program's name (the
# controller finds other instances by process name, as on Windows), and runs it with MONO_IOMAP=all
# (the program's backslash paths) on $DISPLAY, or under xvfb-run when there is none.
set -e
cd "$(dirname "$0")"
dotnet build stubs/relay -nologo -v q
dotnet build src -nologo -v q
cd src/bin/Debug/net48
cp -f "$(readlink -f "$(command -v mono)")" fenlaLio
export MONO_IOMAP=all LD_PRELOAD="$(cd ../../../../stubs/relay/bin/Debug/net48 && pwd)/ptyserial.so"
if [ -n "$DISPLAY" ]; then exec ./fenlaLio fenlaLio.exe; fi
exec xvfb-run -a ./fenlaLio fenlaLio.exe
