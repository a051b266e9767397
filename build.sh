#!/bin/bash
# Builds everything: the native stand-ins, the Media Foundation stand-in, the program and its tests.
set -e
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/stubs/build.sh"
dotnet build "$here/src/ToMp4aConverter.vbproj" -c Release -nologo -v q -clp:ErrorsOnly
dotnet build "$here/tests/ToMp4aConverter.Tests.vbproj" -c Release -nologo -v q -clp:ErrorsOnly
