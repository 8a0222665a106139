#!/usr/bin/env bash
# Installs what is missing, builds everything, starts the service (service.sh), runs all tests
# and stops what it started.
set -e
cd "$(dirname "$0")"
missing=$(for p in mono-complete mono-fastcgi-server4 nginx-light curl; do dpkg -s $p >/dev/null 2>&1 || echo $p; done)
if [ -n "$missing" ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi
dotnet build Backend.slnx
trap 'bash service.sh stop' EXIT
bash service.sh start
export MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$PWD/.run/eventlog
dotnet test tests/Tests.vbproj --no-build > .run/test.out 2>&1 && status=0 || status=$?
cat .run/test.out
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\2 passed, \1 failed/p' .run/test.out
exit $status
