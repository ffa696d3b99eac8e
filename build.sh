#!/usr/bin/env bash
# Builds every part and runs the tests: ./build.sh
# Test results: .build/test-results/*.trx
set -euo pipefail
cd "$(dirname "$0")"
dotnet build DMX.sln -nologo -clp:ErrorsOnly
rm -rf .build/test-results
dotnet test DMX.sln --no-build -nologo --logger "trx;LogFileName=results.trx" --results-directory .build/test-results
