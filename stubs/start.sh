#!/usr/bin/env bash
# Starts the monitor as its users run it, with the stand-ins it needs here: a screen (Xvfb, when no
# DISPLAY is set), the SQL Server stand-in on a fresh database holding the schema and settings
# pattern 00001 (it watches run/watch for idou.txt and saves imports under run/save), the
# early-voting system stand-in, and Mirenia.exe. Put a data file at run/watch/idou.txt to import it.
# With the argument "example" it starts the library example instead of the monitor.
cd "$(dirname "$0")/.."
root=$PWD
bash build.sh || exit 1
run=$root/run
mkdir -p "$run/watch" "$run/save"
rm -f "$run/mirenia.db"
i=0
for value in idou.txt "$run/watch" "$run/save" 1 "" "" ""; do
  i=$((i + 1))
  echo "INSERT INTO ホスト連携情報 (c_id, c_key, c_skey, c_data) VALUES ('A1', '00001', '00$i', '$value');"
done > "$run/settings.sql"
export MONO_IOMAP=all LD_LIBRARY_PATH=$root/stubs/native/bin FONTCONFIG_FILE=$root/stubs/fonts.conf
pids=()
trap 'kill "${pids[@]}" 2>/dev/null' EXIT
if [ -z "$DISPLAY" ]; then
  Xvfb :95 -screen 0 1280x1024x24 -nolisten tcp & pids+=($!)
  export DISPLAY=:95
fi
mono stubs/SqlServer/bin/Debug/net48/SqlServerStub.exe 1433 "$run/mirenia.db" 001_Mirenia/src/Schema.sql "$run/settings.sql" & pids+=($!)
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
if [ "$1" = example ]; then
  mono examples/LibraryExample/bin/Debug/net48/LibraryExample.exe 1433
  exit
fi
mono stubs/EarlyVoting/bin/Debug/net48/EarlyVoting.exe & pids+=($!)
mono 001_Mirenia/src/bin/Debug/net48/Mirenia.exe
