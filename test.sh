#!/usr/bin/env bash
# Builds every project of Enterprise.sln and runs every test project under Mono.
# The desktop programs need a display with a window manager: without one, this runs itself under Xvfb.
set -u
cd "$(dirname "$0")"
if [ -z "${DISPLAY:-}" ]; then exec xvfb-run -a -s "-screen 0 1280x1024x24" "$0" --own-display; fi
if [ "${1:-}" = --own-display ]; then matchbox-window-manager -use_titlebar no >/dev/null 2>&1 & fi
export MONO_IOMAP=all
dotnet build Enterprise.sln -nologo -v q || exit 1
runner=$(find ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48 -name xunit.console.exe)
passed=0; failed=0
for dll in tests/*/bin/Debug/*.Tests.dll; do
  # Each run gets a home of its own: Mono keeps the file dialogs' last folder there.
  out=$(HOME=$(mktemp -d) mono "$runner" "$dll" -noshadow 2>&1); echo "$out"
  read -r t e f s < <(echo "$out" | sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p')
  [ -n "${t:-}" ] || { echo "no summary from $dll"; e=1; t=1; f=0; s=0; }
  passed=$((passed + t - e - f - s)); failed=$((failed + e + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
