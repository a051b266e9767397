#!/bin/bash
# Starts To M4A converter under Mono with the stand-ins of stubs/ (see README.md); the arguments
# (audio files to add) go to the program. Run ./build.sh first.
here=$(cd "$(dirname "$0")" && pwd)
export MONO_IOMAP=all MONO_CONFIG="$here/stubs/native/lib/mono.config" PATH="$here/stubs:$PATH"
exe="$here/src/bin/Release/ToMp4aConverter.exe"
if [ -n "$DISPLAY" ]; then exec mono "$exe" "$@"; fi
exec xvfb-run -a -s "-screen 0 1280x1024x24" mono "$exe" "$@"
