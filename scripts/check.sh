#!/usr/bin/env bash
# Installs what is missing, builds everything, and runs the tests against a throwaway
# PostgreSQL cluster that it starts and stops itself. Ends with "N passed, N failed".
set -e
here=$(cd "$(dirname "$0")/.." && pwd)
cd "$here"
bash scripts/setup.sh
dotnet build src/FrmHandyGARTERA.vbproj -v q -nologo
dotnet build tests/Tests.vbproj -v q -nologo
export FRMHANDY_PGPORT=${FRMHANDY_PGPORT:-55432}
pgdir=$(mktemp -d /tmp/frmhandy-pg.XXXXXX)
trap 'bash scripts/pg.sh stop "$pgdir"; rm -rf "$pgdir"' EXIT
bash scripts/pg.sh "$pgdir" "$FRMHANDY_PGPORT"
if [ -z "$DISPLAY" ]; then
  Xvfb :$((FRMHANDY_PGPORT % 100 + 100)) -noreset -screen 0 1280x1024x24 >/dev/null 2>&1 & xvfb=$!
  trap 'kill $xvfb 2>/dev/null || true; bash scripts/pg.sh stop "$pgdir"; rm -rf "$pgdir"' EXIT
  export DISPLAY=:$((FRMHANDY_PGPORT % 100 + 100))
  # The first program run must not start before the screen takes connections.
  for i in $(seq 50); do [ -S /tmp/.X11-unix/X${DISPLAY#:} ] && break; sleep 0.2; done
fi
out=$(mktemp)
set +e
# The runner is copied beside the tests, so the program code they call finds its INI\ there.
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/* tests/bin/Debug/net48/
(cd tests/bin/Debug/net48 && LANG=ja_JP.SJIS MONO_IOMAP=all mono xunit.console.exe Tests.dll -noshadow) | tee "$out"
set -e
line=$(grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+' "$out" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line"); errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line"); skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
[ -n "$line" ] || { echo "0 passed, 1 failed"; exit 1; }
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
[ "$((failed + errors))" = 0 ] && [ "$total" -gt 0 ]
