#!/usr/bin/env bash
# Starts or stops what PushService needs: the config server stand-in, Mono's FastCGI host
# of /iAServices and nginx in front of it. Run from anywhere after a build:
#   bash service.sh start    # then http://localhost/iAServices/PushService.asmx answers
#   bash service.sh stop
# Pids and the hosts' output go to .run/ in the repository; the service's own log goes to
# Web.config's LogPath.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
mkdir -p .run
case "$1" in
start)
    # The account that Web.config's Basic authentication accepts, made once with a random password
    users=iAServices/src/App_Data/users.xml
    [ -f $users ] || { mkdir -p "$(dirname $users)"
        echo "<users><user name=\"pushclient\" password=\"$(od -An -N12 -tx1 /dev/urandom | tr -d ' \n')\" /></users>" > $users; }
    (cd stubs/ConfigServer/bin/Debug/net48 && exec mono ConfigServer.exe) > .run/configserver.out 2>&1 &
    echo $! > .run/configserver.pid
    fastcgi-mono-server4 --applications=/iAServices:"$PWD/iAServices/src" --socket=tcp:127.0.0.1:9000 > .run/fastcgi.out 2>&1 &
    echo $! > .run/fastcgi.pid
    nginx -c "$PWD/iAServices/nginx.conf" -g "pid $PWD/.run/nginx.pid; error_log $PWD/.run/nginx.err;"
    for i in $(seq 60); do
        # 401 until a caller signs in: the service itself answers
        [ "$(curl -s -o /dev/null -w '%{http_code}' http://localhost/iAServices/PushService.asmx?wsdl)" = 401 ] && { echo "PushService is up"; exit 0; }
        sleep 1
    done
    echo "PushService did not answer; see .run/" >&2; exit 1 ;;
stop)
    nginx -c "$PWD/iAServices/nginx.conf" -g "pid $PWD/.run/nginx.pid; error_log $PWD/.run/nginx.err;" -s stop || true
    for p in fastcgi configserver; do
        [ -f .run/$p.pid ] && kill "$(cat .run/$p.pid)" 2>/dev/null || true
        rm -f .run/$p.pid
    done ;;
*)
    echo "usage: bash service.sh start|stop" >&2; exit 2 ;;
esac
