#!/bin/bash
# Start: the Visual Studio stand-in, with the extension's parts, in a virtual X display (or on
# $DISPLAY when one is set). An unknown word at its prompt lists the commands.
set -e
cd "$(dirname "$0")"
export VSB_HOST=${VSB_HOST:-127.0.0.1} VSB_USER=${VSB_USER:-vsbtest} VSB_PASSWORD=${VSB_PASSWORD:-vsbtest-Pass1}
export MONO_IOMAP=all
dotnet build stubs/VisualStudio.Host/VisualStudio.Host.csproj -nologo -v q >&2
host=stubs/VisualStudio.Host/bin/Debug/net48/VisualStudio.Host.exe
if [ -n "$DISPLAY" ]; then exec mono "$host" "$@"; else exec xvfb-run -a mono "$host" "$@"; fi
