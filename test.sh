#!/usr/bin/env bash
# Installs what the build and the tests need, builds every part and runs all tests under Mono in Xvfb.
# Runs the test projects of the solution (<part>/tests). Prints the totals as one line "N passed, N failed"; exits non-zero when a test fails or no test ran.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
SUDO=""; [ "$(id -u)" = 0 ] || SUDO=sudo
$SUDO apt-get update -qq >/dev/null
DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -qq mono-devel libmono-system-windows-forms4.0-cil libgdiplus \
  libmono-i18n-west4.0-cil xvfb xauth net-tools curl openssl gcc python3 python3-aiosmtpd >/dev/null || exit 1
dotnet build CommandShell.slnx -nologo -v q -clp:ErrorsOnly || exit 1
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
DLLS=$(sed -nE 's#.*Path="(.*/tests)/([^/]*)\.(cs|vb)proj".*#\1/bin/Debug/net48/\2.dll#p' CommandShell.slnx)
[ -n "$DLLS" ] || { echo "0 passed, 0 failed"; echo "no test assembly was built"; exit 1; }
LOG=$(mktemp)
timeout 2400 xvfb-run -a -s "-screen 0 1280x1024x24" mono "$RUNNER" $DLLS -parallel none -noshadow 2>&1 | tee "$LOG"
RC=${PIPESTATUS[0]}
TOTAL=0; FAILED=0; SKIPPED=0
while read -r t e f s; do TOTAL=$((TOTAL+t)); FAILED=$((FAILED+e+f)); SKIPPED=$((SKIPPED+s)); done < <(
  sed -nE 's/.*Total: *([0-9]+), Errors: *([0-9]+), Failed: *([0-9]+), Skipped: *([0-9]+).*/\1 \2 \3 \4/p' "$LOG")
rm -f "$LOG"
echo "$((TOTAL-FAILED-SKIPPED)) passed, $FAILED failed"
[ "$TOTAL" -gt 0 ] && [ "$FAILED" = 0 ] && [ "$RC" = 0 ]
