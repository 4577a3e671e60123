#!/usr/bin/env bash
# Builds and starts BririLin under Mono with the stand-ins from stubs/; arguments go to the program.
set -euo pipefail
cd "$(dirname "$0")"
make -s -C stubs
dotnet build BririLin/src -nologo -v q -clp:ErrorsOnly
export MONO_IOMAP=all MONO_THREADS_SUSPEND=preemptive LD_LIBRARY_PATH="$PWD/stubs/bin" PATH="$PWD/stubs:$PATH"
cd BririLin/src/bin/Debug/net48
exec mono BririLin.exe "$@"
