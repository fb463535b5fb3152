#!/usr/bin/env bash
# Builds the site and the tests, starts the site (./site.sh), runs the tests, stops the site.
set -uo pipefail
cd "$(dirname "$0")"
./site.sh start || { ./site.sh stop; exit 1; }
OUT=.run/tests.log
for try in 1 2; do
  MONO_IOMAP=all dotnet test tests/CalreDor.Tests -nologo 2>&1 | tee "$OUT"
  rc=${PIPESTATUS[0]}
  # Mono's test host now and then crashes in its loader as the run starts: then run once more.
  [ "$try" = 1 ] && grep -q "Test host process crashed" "$OUT" || break
done
./site.sh stop
exit $rc
