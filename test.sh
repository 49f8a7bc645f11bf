#!/usr/bin/env bash
# Starts the site (start.sh), runs the tests in tests/, stops what it started, exits with the tests' status.
cd "$(dirname "$0")"
status=1
bash start.sh && { dotnet test tests/Tests.vbproj; status=$?; }
bash stop.sh
exit $status
