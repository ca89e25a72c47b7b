#!/usr/bin/env bash
# ./test.sh: the site on a fresh database in the background, then the tests; exits with their status.
exec "$(dirname "$0")/start.sh" --fresh dotnet test "$(dirname "$0")/tests"
