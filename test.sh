#!/bin/bash
# Builds every project of the solution and runs all tests (under Xvfb, tests run on Mono).
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
export PATH="$PWD/stubs/bin:$PATH"
export NTLM_USER_FILE="$PWD/stubs/ntlm_user"
dotnet build RALVAVAN.slnx
# The SQL Server stand-in runs for the tests and is stopped after them when this script started it.
if [ "$(stubs/SqlServer/start)" = started ]; then trap stubs/SqlServer/stop EXIT; fi
xvfb-run -a dotnet test RALVAVAN.slnx --no-build
