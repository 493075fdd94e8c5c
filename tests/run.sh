#!/usr/bin/env bash
# README's test command: installs what is missing (Debian packages), starts MariaDB with the
# Bradaren schema, builds the solution and runs every test under Xvfb with xunit's console
# runner on Mono. Each test assembly runs in its own runner, whose progress lines are counted:
# Mono may abort while unloading a test AppDomain after the last test, so its exit code alone
# does not tell.
set -u
cd "$(dirname "$0")/.."
missing=""
for p in mono-complete xvfb xauth x11-utils mariadb-server gcc; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null || exit 1
fi
bash stubs/mariadb/start.sh || exit 1
dotnet build GarriTro.slnx -nologo -v q -clp:ErrorsOnly || exit 1

runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
# stubs/net stands in for Windows' NET command, which the engine runs before unpacking stylesheets.
export MONO_IOMAP=all XDG_CONFIG_HOME="$(mktemp -d)" PATH="$PWD/stubs/net:$PATH"
passed=0; failed=0; status=0
for assembly in tests/GarriTro.Tests/bin/GarriTro.Tests.dll tests/WebUpdate.Tests/bin/WebUpdate.Tests.dll; do
  log="$(mktemp)"
  xvfb-run -a mono "$runner" "$assembly" -noshadow -teamcity > "$log" 2>&1
  grep -a -E "^\s+(at |Expected|Actual|Assert)|testFailed" "$log" | cut -c1-400
  started=$(grep -ac "##teamcity\[testStarted" "$log")
  nfailed=$(grep -ac "##teamcity\[testFailed" "$log")
  nfinished=$(grep -ac "##teamcity\[testFinished" "$log")
  echo "$assembly: $started run, $nfailed failed"
  if [ "$started" -eq 0 ] || [ "$nfinished" -ne "$started" ] || ! grep -aq "testSuiteFinished.*name='[^']*$(basename "$assembly")'" "$log"; then
    echo "$assembly did not run to its end"; tail -40 "$log"; status=1
  fi
  passed=$((passed + nfinished - nfailed)); failed=$((failed + nfailed))
  rm -f "$log"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$status" -eq 0 ]
