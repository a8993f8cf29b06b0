#!/bin/sh
# Starts the stand-in host program of stubs/PCDLRN and keeps it running until it is ended. Mono
# names a process after its binary, so it runs through a copy of mono named PCDLRN.
set -e
dir=$(cd "$(dirname "$0")" && pwd)/bin/Debug/net48
cp -f "$(command -v mono)" "$dir/PCDLRN"
exec "$dir/PCDLRN" "$dir/pcdlrn.exe"
