#!/bin/sh
# Makes the database templates psi.mdb, local.mdb and empty.mdb (SQLite files with .mdb names)
# from the schema files beside this script, into the folder given (e.g. <base>/DK/Templates).
# Needs the sqlite3 command (Debian package sqlite3).
set -e
here=$(cd "$(dirname "$0")" && pwd)
out=${1:?usage: make-templates.sh OUTPUT-FOLDER}
mkdir -p "$out"
for db in psi local; do
  rm -f "$out/$db.mdb"
  sqlite3 "$out/$db.mdb" < "$here/$db.sql"
done
rm -f "$out/empty.mdb"
sqlite3 "$out/empty.mdb" "PRAGMA user_version = 1;"
