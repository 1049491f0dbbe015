#!/usr/bin/env bash
# Builds everything, starts the stand-ins the tests need (a screen, the SQL Server stand-in on a
# fresh database), runs the xunit tests under Mono and ends with the line "N passed, N failed".
cd "$(dirname "$0")/.."
root=$PWD
bash build.sh || exit 1
export MONO_IOMAP=all LD_LIBRARY_PATH=$root/stubs/native/bin PATH=$root/stubs/bin:$PATH ComSpec=$root/stubs/bin/cmd FONTCONFIG_FILE=$root/stubs/fonts.conf
work=$(mktemp -d)
pids=()
# The SQL_Server test restarts the stand-in through the net stand-in (which keeps its state in
# $TMPDIR), so the server on 1433 is ended through the net stand-in, which finds its pid by port.
export TMPDIR=$work
trap 'SQLSTUB_PORT=1433 net stop MSSQLSERVER >/dev/null; kill "${pids[@]}" 2>/dev/null; rm -rf "$work"' EXIT
if [ -z "$DISPLAY" ]; then
  Xvfb :97 -screen 0 1280x1024x24 -nolisten tcp & pids+=($!)
  export DISPLAY=:97
fi
mono stubs/SqlServer/bin/Debug/net48/SqlServerStub.exe 1433 "$work/test.db" 001_Mirenia/src/Schema.sql & pids+=($!)
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
# The runner sits beside the tests, so Application.StartupPath is the tests' folder, where the monitor makes its Log.
bin=tests/Mirenia.Tests/bin/Debug/net48
cp -r "$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"xunit.runner.console/2.9.3/tools/net48/. "$bin/"
mono "$bin/xunit.console.exe" "$bin/Mirenia.Tests.dll" -parallel none -xml "$work/result.xml"
passed=$(grep -o 'passed="[0-9]*"' "$work/result.xml" | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' "$work/result.xml" | head -1 | tr -dc 0-9)
echo "${passed:-0} passed, ${failed:-1} failed"
[ "${failed:-1}" = 0 ] && [ -n "$passed" ]
