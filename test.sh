#!/bin/bash
# Serves the site as start.sh does, loads the test rows, runs the tests against the site,
# then stops what it started. Exits non-zero when a test fails.
cd "$(dirname "$0")"
export PORT=${PORT:-8080}
mysqladmin ping >/dev/null 2>&1 || database_started=yes

./start.sh &
site=$!
until [[ $(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/") =~ ^[1-46-9] ]]; do
	kill -0 $site 2>/dev/null || { echo "the site did not start"; exit 1; }
	sleep 2
done

mysql < tests/data/rows.sql && dotnet test tests
status=$?

kill $site
wait $site
[ -n "$database_started" ] && service mariadb stop
exit $status
