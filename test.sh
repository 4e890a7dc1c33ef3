#!/usr/bin/env bash
# Installs what is missing, builds, and runs the tests under Mono; ends with "N passed, N failed".
set -u
cd "$(dirname "$0")"
bash setup.sh || exit 1
rm -rf tests/TestResults
MONO_IOMAP=all LD_LIBRARY_PATH="$PWD/stubs/office${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" \
    dotnet test tests/Tests.vbproj --logger "trx;LogFileName=results.trx" --results-directory tests/TestResults
counters=$(grep -o '<Counters [^>]*>' tests/TestResults/results.trx 2>/dev/null)
passed=$(echo "$counters" | sed -n 's/.* passed="\([0-9]*\)".*/\1/p')
failed=$(echo "$counters" | sed -n 's/.* failed="\([0-9]*\)".*/\1/p')
echo "${passed:-0} passed, ${failed:-0} failed"
[ "${passed:-0}" -gt 0 ] && [ "${failed:-0}" -eq 0 ]
