#!/usr/bin/env bash
# Stops what start.sh started: nginx and fastcgi-mono-server4, then PostgreSQL (--site: the first two only).
cd "$(dirname "$0")"
run=$PWD/.run
[ -f "$run/nginx.pid" ] && nginx -c "$run/nginx.conf" -s stop 2>/dev/null
[ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null
rm -f "$run/nginx.pid" "$run/fastcgi.pid" "$run/fastcgi.sock"
if [ "${1:-}" != --site ]; then
    pg_ctlcluster "$(ls /etc/postgresql | sort -n | tail -n 1)" main stop 2>/dev/null
fi
exit 0
