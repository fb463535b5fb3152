#!/usr/bin/env bash
# Builds the site and the tests, starts the site (./site.sh), runs the tests, stops the site.
set -uo pipefail
cd "$(dirname "$0")"
./site.sh start || { ./site.sh stop; exit 1; }
MONO_IOMAP=all dotnet test tests/CalreDor.Tests -nologo
rc=$?
./site.sh stop
exit $rc
