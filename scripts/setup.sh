#!/usr/bin/env bash
# Installs what the build, the tests and the program need and this machine lacks:
# Mono (runs the net48 program and the tests), Xvfb (a screen where there is none), PostgreSQL 15,
# a Japanese font, and the ja_JP.SJIS locale: with it Mono's default (ANSI) encoding is Shift_JIS,
# as on the Japanese Windows the program was made for.
set -e
missing=()
command -v mono >/dev/null || missing+=(mono-complete)
command -v Xvfb >/dev/null || missing+=(xvfb)
[ -x /usr/lib/postgresql/15/bin/pg_ctl ] || missing+=(postgresql)
[ -f /usr/share/i18n/charmaps/SHIFT_JIS.gz ] || missing+=(locales)
fc-list 2>/dev/null | grep -qi ipa || missing+=(fonts-ipafont-gothic)
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
fi
locale -a | grep -qi '^ja_JP.sjis$' || localedef -f SHIFT_JIS -i ja_JP ja_JP.SJIS 2>/dev/null || true
