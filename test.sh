#!/bin/bash
# Starts the site on a freshly loaded database, runs the tests against it and stops what it started.
cd "$(dirname "$0")"
FRESH_DB=1 ./start.sh || exit 1
dotnet test tests/Tests.vbproj; rc=$?
kill $(cat .run/*.pid)
[ -f .run/postgres.started ] && pg_ctlcluster "$(cat .run/postgres.started)" main stop && rm .run/postgres.started
exit $rc
