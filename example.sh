#!/usr/bin/env bash
# Installs what is missing, builds the example and runs it under Mono with the given arguments.
set -eu
cd "$(dirname "$0")"
bash setup.sh
dotnet build example/Example.vbproj -v q -nologo >/dev/null
MONO_IOMAP=all LD_LIBRARY_PATH="$PWD/stubs/office${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" \
    mono example/bin/Debug/net48/Example.exe "$@"
