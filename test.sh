#!/bin/bash
# Builds every project of the solution and runs all tests (under Xvfb, tests run on Mono).
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
export PATH="$PWD/stubs/bin:$PATH"
dotnet build RALVAVAN.slnx
xvfb-run -a dotnet test RALVAVAN.slnx --no-build
