#!/bin/sh
# Builds each C stand-in here into bin/lib<name>.so at the root, where Mono finds the native
# libraries that the parts import by their Windows names (ole32.dll -> libole32.so).
set -e
here=$(cd "$(dirname "$0")" && pwd)
out="$here/../../bin"
mkdir -p "$out"
for c in "$here"/*.c; do
  name=$(basename "$c" .c)
  gcc -shared -fPIC -O1 -Wall -o "$out/lib$name.so" "$c" -ldl -lm
done
