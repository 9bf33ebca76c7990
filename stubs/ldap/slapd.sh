#!/bin/sh
# Starts the directory stand-in on 127.0.0.1:389 with a fresh copy of seed.ldif, or with "stop"
# stops the one that it started.
set -e
cd "$(dirname "$0")"
if [ -f run/slapd.pid ]; then
    kill "$(cat run/slapd.pid)" 2>/dev/null || rm -f run/slapd.pid
    while [ -f run/slapd.pid ]; do sleep 0.1; done
fi
[ "$1" = stop ] && exit 0
rm -rf run && mkdir -p run/data
slapadd -q -f slapd.conf -l seed.ldif
slapd -f slapd.conf -h ldap://127.0.0.1:389/
