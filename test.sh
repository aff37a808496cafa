#!/usr/bin/env bash
# Installs with apt-get what is missing, starts the site (start.sh: MariaDB, the schema, the build)
# and runs every test against it; the site is stopped at the end.
set -e
cd "$(dirname "$0")"
missing=""
for package in mono-complete mariadb-server mono-fastcgi-server4 nginx-light curl; do
    dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
trap 'bash start.sh stop' EXIT
bash start.sh
dotnet test tests/Tests.vbproj -nologo
