#!/bin/bash
# Builds everything and runs the tests under Mono, with the stand-ins of stubs/ and a virtual
# display where there is none. Arguments pick tests by name.
set -e
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/build.sh"
export MONO_IOMAP=all MONO_CONFIG="$here/stubs/native/lib/mono.config" PATH="$here/stubs:$PATH"
cd "$here/tests/bin/Release"
if [ -n "$DISPLAY" ]; then exec mono --debug ToMp4aConverter.Tests.exe "$@"; fi
exec xvfb-run -a -s "-screen 0 1280x1024x24" mono --debug ToMp4aConverter.Tests.exe "$@"
