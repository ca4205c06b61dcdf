#!/usr/bin/env bash
# DI0208 を起動する: 見本データベース、PDF プリンター（CUPS）、画面（表示が無ければ Xvfb）を用意して実行
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v q
rm -f /tmp/DI0208.db
sqlite3 /tmp/DI0208.db < src/schema.sql
sqlite3 /tmp/DI0208.db < stubs/sample.sql
bash .ci/cups
cd src/bin/Debug/net48
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then exec mono DI0208.exe; else exec xvfb-run -a -s "-screen 0 1024x768x24" mono DI0208.exe; fi
