#!/bin/bash
# Installs what is missing (Debian's mono-complete, xvfb with xauth, mariadb-server), starts
# MariaDB when it is not running, gives the tests their database user, builds everything and
# runs the tests.
set -eo pipefail
cd "$(dirname "$0")"
missing=""
for package in mono-complete xvfb xauth mariadb-server; do
    dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
if ! mariadb-admin ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    (mariadbd --user=mysql >/tmp/mariadb.log 2>&1 &)
    for _ in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -e "CREATE USER IF NOT EXISTS 'backend'@'localhost' IDENTIFIED BY 'backend';
            GRANT ALL PRIVILEGES ON \`backend%\`.* TO 'backend'@'localhost';"
dotnet build Backend.slnx -v q -nologo
xvfb-run -a --server-args="-screen 0 1280x1024x24 -noreset" dotnet test Backend.slnx --no-build -nologo 2>&1 | tee /tmp/backend-test.log
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\2 passed, \1 failed/p' /tmp/backend-test.log
