#!/usr/bin/env bash
# Stand-in for the Windows DLLs: builds libwin32stub.so and installs it, with the dllmap entries Mono reads,
# beside cosPlayer.exe, cosWatcher.exe and pellaVik.dll in each folder given. Only for runs under Mono.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
lib="$here/libwin32stub.so"
if [ ! -f "$lib" ] || [ "$here/win32stub.c" -nt "$lib" ]; then
  gcc -shared -fPIC -O2 -o "$lib" "$here/win32stub.c" -ldl
fi
for dir in "$@"; do
  dir="$(cd "$dir" && pwd)"
  cp "$lib" "$dir/"
  for asm in cosPlayer.exe cosWatcher.exe pellaVik.dll; do
    [ -f "$dir/$asm" ] || continue
    config="$dir/$asm.config"
    [ -f "$config" ] || printf '<?xml version="1.0" encoding="utf-8"?>\n<configuration>\n</configuration>\n' > "$config"
    grep -q libwin32stub "$config" && continue
    python3 - "$config" "$here/dllmap.xml" "$dir" <<'PY'
import sys
config, entries = sys.argv[1], open(sys.argv[2]).read().replace("@DIR@", sys.argv[3])
text = open(config).read()
at = text.rindex("</configuration>")
open(config, "w").write(text[:at] + entries + text[at:])
PY
  done
done
