#!/usr/bin/env bash
# Installs what the build, the tests and the program need and this machine lacks:
# Mono (runs the net48 program and the tests), Xvfb (a screen where there is none), PostgreSQL 15.
set -e
missing=()
command -v mono >/dev/null || missing+=(mono-complete)
command -v Xvfb >/dev/null || missing+=(xvfb)
[ -x /usr/lib/postgresql/15/bin/pg_ctl ] || missing+=(postgresql)
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
fi
