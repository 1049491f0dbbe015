#!/usr/bin/env bash
# Builds the three parts, the tests, the library example and the stand-ins in stubs/.
set -e
cd "$(dirname "$0")"
dotnet build Mirenia.slnx -nologo -v q
mkdir -p stubs/native/bin
gcc -shared -fPIC -o stubs/native/bin/libuser32.so stubs/native/user32.c -lX11 -lXtst
gcc -shared -fPIC -o stubs/native/bin/libkernel32.so stubs/native/kernel32.c
gcc -shared -fPIC -o stubs/native/bin/libodbccp32.so stubs/native/odbccp32.c -lodbcinst
