#!/usr/bin/env bash
# Installs what the machine lacks, builds everything and runs all tests (a clean checkout is enough).
set -euo pipefail
cd "$(dirname "$0")"

packages="mono-complete ffmpeg espeak-ng flite sox pocketsphinx pocketsphinx-en-us libmp3lame0 privoxy ca-certificates openssl"
missing=""
for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi

export MONO_IOMAP=all
bash stubs/DictationServer/setup.sh   # the dictation service stand-in: certificate, build, start
dotnet build DictationClient.sln -v q -nologo
log=$(mktemp)
status=0
for tests in tests/RALDEREN.Tests tests/PELREBEX.Tests; do   # one after the other: both use the machine's audio tools
  dotnet test "$tests" --no-build -nologo 2>&1 | tee -a "$log" || status=$?
done
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
echo "tests: $passed passed, $failed failed"
exit $status
