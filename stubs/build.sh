#!/bin/bash
# Builds the native stand-ins (see the top of each .c file) into stubs/native/lib, with the Mono
# config (the system's, plus the dllmaps that point the program's DllImports at them).
set -e
here=$(cd "$(dirname "$0")" && pwd)
lib=$here/native/lib
mkdir -p "$lib"
gcc -shared -fPIC -O2 -Wall -o "$lib/libbassstub.so" "$here/native/bass.c" "$here/native/tags.c"
gcc -shared -fPIC -O2 -Wall -o "$lib/libwinstub.so" "$here/native/win32.c" -ldl
{
  grep -v '</configuration>' /etc/mono/config
  for dll in bass.dll tags.dll; do
    echo "  <dllmap dll=\"$dll\" target=\"$lib/libbassstub.so\"/>"
  done
  for dll in user32 gdi32 ole32.dll; do
    echo "  <dllmap dll=\"$dll\" target=\"$lib/libwinstub.so\"/>"
  done
  echo "  <dllmap dll=\"kernel32.dll\"><dllentry dll=\"$lib/libwinstub.so\" name=\"MulDiv\" target=\"MulDiv\"/></dllmap>"
  echo '</configuration>'
} > "$lib/mono.config"
