#!/bin/bash
# Builds the solution and runs every test class of both xunit projects under Mono, each class in a process of its own
# (the drivers keep state in static members); the last line is "N passed, N failed".
cd "$(dirname "$0")/.." || exit 1
export MONO_IOMAP=all
# Native stand-ins: kernel32's INI functions (libkernel32.so on the library path), scpd_net, plcommpro, and the shim that lets
# SerialPort open the serial receiver stand-in's pseudo-terminal (preloaded for the tests).
bash stubs/kernel32/build.sh && bash stubs/scpd_net/build.sh && bash stubs/plcommpro/build.sh && bash stubs/InovonicsReceiver/build.sh || { echo "0 passed, 1 failed"; exit 1; }
dotnet build IS2000.slnx -nologo -v q 2>&1 | grep -E ' error |rror\(s\)' | sort -u
[ "${PIPESTATUS[0]}" = 0 ] || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
passed=0; failed=0
# What a test class adds or changes goes after it: the IS2000 database, Mono's registry and IS2000_HOME are put back as they
# were before the run, so that the programs started afterwards find what db/setup.sh made and what the user added.
home=${IS2000_HOME:-/var/lib/is2000}; snap=$(mktemp -d); keep="etc/mono/registry ${HOME#/}/.mono/registry ${home#/}"
mysqldump IS2000 > "$snap/db.sql" && (cd / && tar -cf "$snap/files.tar" --ignore-failed-read $keep 2>/dev/null) || { echo "0 passed, 1 failed"; exit 1; }
restore() { mysql IS2000 < "$snap/db.sql"; (cd / && rm -rf $keep && tar -xf "$snap/files.tar"); }
# Forms and ActiveX hosts need a display.
xvfb=""; command -v xvfb-run >/dev/null && xvfb="xvfb-run -a"
for dll in tests/CSharpTests/bin/Debug/net48/CSharpTests.dll tests/VBTests/bin/Debug/net48/VBTests.dll; do
  dir=$(dirname "$dll")
  classes=$(TEST_DLL="$dll" MONO_PATH="$dir" csharp tests/classes.cs) || { failed=$((failed+1)); continue; }
  for cls in $classes; do
    # Mono 6.8 now and then ends the process itself (a native crash, or its LDAP client's reader thread throwing on a
    # connection that Mono's directory classes closed under it), or hangs in unloading the test domain after the class
    # has finished (no summary until the timeout): up to twice more.
    for try in 1 2 3; do
      out=$(timeout 900 $xvfb env LD_PRELOAD=/usr/local/lib/libptyline.so mono "$runner" "$dll" -noshadow -nologo -parallel none -class "$cls" "$@" 2>&1)
      restore
      echo "$out" | grep -qE 'Total: [0-9]+' && break
      echo "$out" | grep -qE 'Native Crash Reporting|Ldap.Connection\+ReaderThread.Run|^ *Finished: ' || break
      echo "$cls: Mono aborted the process (native crash or LDAP reader thread) or hung unloading the finished class"
    done
    line=$(echo "$out" | grep -E 'Total: [0-9]+' | tail -1)
    t=$(echo "$line" | sed -nE 's/.*Total: ([0-9]+).*/\1/p'); f=$(echo "$line" | sed -nE 's/.*Failed: ([0-9]+).*/\1/p')
    sk=$(echo "$line" | sed -nE 's/.*Skipped: ([0-9]+).*/\1/p')
    if [ -z "$t" ]; then echo "$out" | tail -30; echo "$cls: no result"; failed=$((failed+1)); continue; fi
    [ "${f:-0}" = 0 ] || echo "$out" | grep -A25 '\[FAIL\]'
    echo "$cls: $t tests, ${f:-0} failed"
    passed=$((passed+t-${f:-0}-${sk:-0})); failed=$((failed+${f:-0}))
  done
done
rm -rf "$snap"
echo "$passed passed, $failed failed"
[ "$failed" = 0 ]
