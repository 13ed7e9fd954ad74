#!/usr/bin/env bash
# Builds the site and starts it in the background on http://127.0.0.1:8080/: nginx in front of
# fastcgi-mono-server4, and the stand-in directory (slapd on 127.0.0.1:389, from a fresh database).
# Running it again stops what it started before and starts it anew.
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v quiet
mkdir -p run
for pidfile in run/*.pid; do
    [ -f "$pidfile" ] || continue
    pid=$(cat "$pidfile")
    kill "$pid" 2>/dev/null && while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
    rm -f "$pidfile"
done
rm -rf run/ldap && mkdir run/ldap
slapadd -q -f stubs/directory/slapd.conf -l stubs/directory/people.ldif
slapd -f stubs/directory/slapd.conf -h ldap://127.0.0.1:389/
setsid fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
echo $! > run/fastcgi.pid
nginx -p "$PWD/" -c host/nginx.conf
for i in $(seq 60); do
    curl -sf -o /dev/null http://127.0.0.1:8080/About.aspx && exit 0
    sleep 1
done
echo "the site did not answer; see run/" >&2
exit 1
