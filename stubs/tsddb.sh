#!/usr/bin/env bash
# Stand-in for the host program's database server: starts a private MariaDB (own data folder
# under /tmp, a Unix socket, no networking, no grant tables) if it is not running, creates the
# database tsdexp anew from schema.sql and loads the data file given as $1, if any.
# Usage: bash stubs/tsddb.sh [data.sql]
set -e
here=$(cd "$(dirname "$0")" && pwd)
base=/tmp/tsdexp-mariadb
sock=$base/mysqld.sock
if ! mariadb-admin --socket="$sock" ping >/dev/null 2>&1; then
   if [ ! -d "$base/data/mysql" ]; then
      rm -rf "$base" && mkdir -p "$base"
      mariadb-install-db --no-defaults --datadir="$base/data" --user="$(id -un)" >"$base/install.log" 2>&1
   fi
   mariadbd --no-defaults --datadir="$base/data" --socket="$sock" --pid-file="$base/mariadb.pid" \
      --skip-networking --skip-grant-tables --user="$(id -un)" --log-error="$base/error.log" \
      </dev/null >/dev/null 2>&1 &
   for _ in $(seq 120); do
      mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break
      sleep 0.5
   done
fi
mariadb --socket="$sock" -e "drop database if exists tsdexp; create database tsdexp"
mariadb --socket="$sock" tsdexp <"$here/schema.sql"
if [ -n "${1:-}" ]; then mariadb --socket="$sock" tsdexp <"$1"; fi
