#!/bin/bash
# Builds the site and serves it in the foreground on http://127.0.0.1:$PORT/ (8080 by default)
# with Apache and mod_mono, after MariaDB is started and the schema loaded. Ctrl-C stops it.
set -e
cd "$(dirname "$0")"
export PORT=${PORT:-8080} SITE_ROOT=$PWD/src RUN_DIR=/var/lib/generictx/run EVENTLOG_DIR=/var/lib/generictx/eventlog
upload=$(sed -n 's/.*key="UploadPath" value="\([^"]*\)".*/\1/p' src/Web.config)

dotnet build src/generictx.vbproj -nologo -v q
# the site runs as www-data, which must pass through every folder above src/
d=$PWD
runuser -u www-data -- test -r "$SITE_ROOT/Web.config" || until [ "$d" = / ]; do chmod o+x "$d"; d=$(dirname "$d"); done
mkdir -p "$upload" "$RUN_DIR" "$EVENTLOG_DIR"
chown www-data:www-data "$upload" "$RUN_DIR" "$EVENTLOG_DIR"
service mariadb start
mysql < db/schema.sql

# mod_mono's backend outlives Apache, and at times stays busy after it is told to end: end what is left of it.
# Apache, stopping, ends its whole process group: it runs in a group of its own.
trap 'mod-mono-server4 --terminate --filename "$RUN_DIR/mod_mono_server"; kill $apache 2>/dev/null; wait
	pkill -u www-data -f -- "--filename $RUN_DIR/mod_mono_server"' EXIT
trap 'exit 0' INT TERM
setsid apache2 -f "$PWD/apache/generictx.conf" -DFOREGROUND &
apache=$!
echo "Serving http://127.0.0.1:$PORT/ (Ctrl-C stops it)"
wait $apache
