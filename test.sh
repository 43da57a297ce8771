#!/bin/bash
# Builds every project of the solution and runs all tests (under Xvfb, tests run on Mono).
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
export PATH="$PWD/stubs/bin:$PATH"
export NTLM_USER_FILE="$PWD/stubs/ntlm_user"
export SystemRoot="$PWD/stubs"   # as on Windows: the code starts %SystemRoot%\system32\notepad.exe
dotnet build RALVAVAN.slnx
# The SQL Server stand-in runs for the tests and is stopped after them when this script started it.
if [ "$(stubs/SqlServer/start)" = started ]; then trap stubs/SqlServer/stop EXIT; fi
# Tests start programs in the background and end them by name; where this machine's init does not reap such
# orphans, their zombies would still be found by name: as root, the tests run in their own PID namespace, whose
# first process (this bash, not xvfb-run, whose wait for Xvfb fails as a namespace's first process) reaps them.
reap=""; [ "$(id -u)" = 0 ] && reap="unshare -p -f --mount-proc"
# Xvfb runs with -noreset: by default it resets whenever its last client leaves, and a program that connects at that
# moment dies with "Could not open display".
# Mono's test host now and then dies of a native crash, or hangs, not because of a test: then the tests run once more.
out=$(mktemp)
for try in 1 2; do
  set +e
  $reap bash -c 'timeout 900 xvfb-run -a -s "-noreset -screen 0 1280x1024x24" dotnet test RALVAVAN.slnx --no-build -m:1; exit $?' 2>&1 | tee "$out"
  status=${PIPESTATUS[0]}
  set -e
  { grep -q "Test host process crashed" "$out" || [ $status = 124 ]; } && [ $try = 1 ] || break
  echo "=== the test host crashed or hung: all tests run again ==="
done
rm -f "$out"
exit $status
