#!/bin/bash
# Starts MariaDB, the Mono FastCGI server and nginx for the web program in $ROOT/web.
set -e
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
RUN="$ROOT/run"
WEB="$ROOT/web"

# MariaDB
if ! mariadb-admin ping >/dev/null 2>&1; then
    service mariadb start || (mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld && (mariadbd --user=mysql >/dev/null 2>&1 &))
fi
for i in $(seq 1 60); do
    mariadb-admin ping >/dev/null 2>&1 && break
    sleep 1
done
mariadb-admin ping >/dev/null

# security: the program's own; security_backup and security_fallback: the data of the servers that config.ini names;
# security_primary: the stand-in primary server's own; security_test: the tests' scratch database.
for db in security security_backup security_fallback security_primary security_test; do
    mariadb -e "CREATE DATABASE IF NOT EXISTS $db;
        CREATE USER IF NOT EXISTS 'security'@'localhost' IDENTIFIED BY 'security';
        CREATE USER IF NOT EXISTS 'security'@'127.0.0.1' IDENTIFIED BY 'security';
        GRANT ALL PRIVILEGES ON $db.* TO 'security'@'localhost', 'security'@'127.0.0.1';"
    mariadb "$db" < "$ROOT/db/schema.sql"
done

# Working folder
mkdir -p "$RUN/logs" "$RUN/nginx-tmp"
for f in "$ROOT"/settings/*; do
    [ -e "$f" ] || continue
    [ "$(basename "$f")" = "nginx.conf" ] && continue
    cp -rn "$f" "$RUN/"
done
if [ -f "$ROOT/settings/Validation_template.apr" ]; then
    cp -n "$ROOT/settings/Validation_template.apr" "$RUN/c:\\xwcg\\Validation_template.apr"
fi
sed -e "s|@RUN@|$RUN|g" -e "s|@WEB@|$WEB|g" "$ROOT/settings/nginx.conf" > "$RUN/nginx.conf"

# Stop what an earlier start left
for p in fastcgi nginx standins; do
    if [ -f "$RUN/$p.pid" ]; then
        pid="$(cat "$RUN/$p.pid")"
        if [ -n "$pid" ] && kill -0 "$pid" 2>/dev/null; then
            kill "$pid" || true
            for i in $(seq 1 20); do
                kill -0 "$pid" 2>/dev/null || break
                sleep 0.5
            done
            kill -9 "$pid" 2>/dev/null || true
        fi
        rm -f "$RUN/$p.pid"
    fi
done

# FastCGI server, run from the working folder, and the stand-in servers of stubs/Servers
cd "$RUN"
nohup mono "$ROOT/stubs/Servers/bin/Debug/net48/StandInServers.exe" >>"$RUN/logs/standins.log" 2>&1 &
echo $! > "$RUN/standins.pid"
nohup fastcgi-mono-server4 /applications=/:"$WEB" /socket=tcp:127.0.0.1:9000 >>"$RUN/logs/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"

# nginx
nginx -c "$RUN/nginx.conf"

# Wait until the program answers
code=000
for i in $(seq 1 120); do
    code="$(curl -s -o /dev/null -m 60 -w '%{http_code}' http://127.0.0.1:8080/ || true)"
    case "$code" in
        000|502|504) sleep 1 ;;
        *) break ;;
    esac
done
case "$code" in
    000|502|504) echo "The program did not answer (HTTP $code); see $RUN/logs" >&2; exit 1 ;;
esac

echo "Running at http://127.0.0.1:8080/ (web root $WEB, working folder $RUN)"
echo "Logs: $RUN/logs/fastcgi.log, $RUN/logs/nginx-error.log, $RUN/logs/nginx-access.log"
