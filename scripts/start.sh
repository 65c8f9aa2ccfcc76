#!/usr/bin/env bash
# Starts FrmHandy as a user runs it, once the build has run (scripts/check.sh): brings up the
# store database (PostgreSQL on port 5433 with db/schema.sql, data in /var/lib/frmhandy/pgdata)
# when it isn't up, then runs the built program under Mono on the screen, on Xvfb where there is
# no DISPLAY. Arguments go to the program, e.g. /auto=1.
set -e
here=$(cd "$(dirname "$0")/.." && pwd)
bash "$here/scripts/setup.sh"
bash "$here/scripts/pg.sh" /var/lib/frmhandy/pgdata 5433
if [ -z "$DISPLAY" ]; then
  Xvfb :90 -screen 0 1280x1024x24 >/dev/null 2>&1 & xvfb=$!
  trap 'kill $xvfb 2>/dev/null' EXIT
  export DISPLAY=:90
fi
cd "$here/src/bin/Debug/net48"
# The sales CSV's working folder C:\MATE\CSV and its default pickup folder C:\CSV: under Mono
# (MONO_IOMAP) their files are looked for in C:/MATE/CSV and C:/CSV below the program folder.
mkdir -p C:/MATE/CSV C:/CSV
LANG=ja_JP.SJIS MONO_IOMAP=all mono FrmHandyGARTERA.exe "$@"
