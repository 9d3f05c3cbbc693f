#!/usr/bin/env bash
# Builds the site and the stand-ins, starts them with the tests' data, runs the tests, stops them.
cd "$(dirname "$0")"
./start.sh tests/testdata.sql || exit 1
MAIL_FOLDER="$PWD/.run/mail" dotnet test tests/PortalTests
status=$?
./start.sh stop
exit $status
