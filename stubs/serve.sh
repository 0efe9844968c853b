#!/usr/bin/env bash
# Stand-in for the download server of WuppoRUS, not the real one: it zips the packages in
# stubs/server/ (and full_rus.zip from the two Russian ones) into a temp folder beside a copy
# of config.xml, adds the built WuppoRUS.exe there as the program update when it exists, and
# serves that folder on http://127.0.0.1:8000/.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
out=$(mktemp -d)
cp "$here/server/config.xml" "$out/"
for package in text_rus text_eng texture_rus texture_eng; do
  (cd "$here/server/$package" && python3 -m zipfile -c "$out/$package.zip" *)
done
mkdir "$out/full_rus"
cp -r "$here/server/text_rus/." "$here/server/texture_rus/." "$out/full_rus/"
(cd "$out/full_rus" && python3 -m zipfile -c "$out/full_rus.zip" *)
rm -r "$out/full_rus"
if [ -f "$here/../src/bin/Debug/net48/WuppoRUS.exe" ]; then
  cp "$here/../src/bin/Debug/net48/WuppoRUS.exe" "$out/"
fi
cd "$out"
exec python3 -m http.server 8000 --bind 127.0.0.1
