#!/bin/bash
# Builds the solution and runs both xunit projects under Mono; the last line is "N passed, N failed".
cd "$(dirname "$0")/.." || exit 1
export MONO_IOMAP=all
# Native stand-ins: kernel32's INI functions (libkernel32.so on the library path), scpd_net, plcommpro, and the shim that lets
# SerialPort open the serial receiver stand-in's pseudo-terminal (preloaded for the tests).
bash stubs/kernel32/build.sh && bash stubs/scpd_net/build.sh && bash stubs/plcommpro/build.sh && bash stubs/InovonicsReceiver/build.sh || { echo "0 passed, 1 failed"; exit 1; }
dotnet build IS2000.slnx -nologo -v q 2>&1 | grep -E ' error |rror\(s\)' | sort -u
[ "${PIPESTATUS[0]}" = 0 ] || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
passed=0; failed=0
# Forms and ActiveX hosts need a display.
xvfb=""; command -v xvfb-run >/dev/null && xvfb="xvfb-run -a"
for dll in tests/CSharpTests/bin/Debug/net48/CSharpTests.dll tests/VBTests/bin/Debug/net48/VBTests.dll; do
  out=$(timeout 1500 $xvfb env LD_PRELOAD=/usr/local/lib/libptyline.so mono "$runner" "$dll" -noshadow -nologo -parallel none "$@" 2>&1); echo "$out" | grep -vE '^\s*$' | grep -v 'Discovering\|Discovered\|Starting:\|Finished:'
  line=$(echo "$out" | grep -E 'Total: [0-9]+' | tail -1)
  t=$(echo "$line" | sed -nE 's/.*Total: ([0-9]+).*/\1/p'); f=$(echo "$line" | sed -nE 's/.*Failed: ([0-9]+).*/\1/p')
  [ -z "$t" ] && { failed=$((failed+1)); continue; }
  sk=$(echo "$line" | sed -nE 's/.*Skipped: ([0-9]+).*/\1/p')
  passed=$((passed+t-${f:-0}-${sk:-0})); failed=$((failed+${f:-0}))
done
echo "$passed passed, $failed failed"
[ "$failed" = 0 ]
