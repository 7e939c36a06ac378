#!/usr/bin/env bash
# Builds the whole solution and runs every test project of it under Mono (Xvfb for the WinForms tests).
# Prints each runner's summary and, last, the plain line "N passed, N failed". Exits non-zero on any failure.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all LANG=de_AT.UTF-8
# Mono's VBCodeProvider runs "vbnc" from PATH: the stand-in hands it on to the SDK's Roslyn compiler.
export PATH="$PWD/stubs/vbnc:$PATH"
dotnet build Enterprise.sln -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }

# Stand-in servers the tests talk to (each stubs/<name>/start.sh starts its server on 127.0.0.1).
started=()
for s in stubs/*/start.sh; do
  [ -f "$s" ] || continue
  bash "$s" && started+=("$(dirname "$s")")
done
trap 'for d in "${started[@]}"; do [ -f "$d/stop.sh" ] && bash "$d/stop.sh"; done' EXIT

runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
# -verbose names each test as it starts; a run still going after 600 s prints its threads (SIGQUIT) and is killed.
run_tests() {
  out=$(xvfb-run -a -s "-screen 0 1280x1024x24" timeout -s QUIT -k 10 600 mono "$runner" "$1" -noshadow -verbose 2>&1)
}
passed=0; failed=0
for proj in $(dotnet sln Enterprise.sln list | grep -E '^tests/.*\.(vb|cs)proj$'); do
  name=$(basename "$proj" | sed 's/\.[a-z]*proj$//')
  dll="$(dirname "$proj")/bin/Debug/net48/$name.dll"
  run_tests "$dll"
  # Now and then the new Xvfb can't be opened yet when the runner starts: such a run is repeated once.
  if echo "$out" | grep -q "initializer for 'System.Windows.Forms.XplatUI' threw"; then
    run_tests "$dll"
  elif ! echo "$out" | grep -q 'Total: [0-9]'; then
    # A run that ended without a result (it hung, or Mono failed) shows where it stopped and is repeated once.
    echo "$name: no result, stopped in:"
    echo "$out" | grep '\[STARTING\]' | tail -1
    echo "$out" | grep -v '\[FINISHED\]\|\[STARTING\]' | tail -n 150
    run_tests "$dll"
  fi
  echo "$out" | grep -E -A2 '\[FAIL\]' | head -60
  echo "$out" | grep -E 'Total:' 
  line=$(echo "$out" | grep -E 'Total: [0-9]+' | tail -1)
  if [ -z "$line" ]; then failed=$((failed + 1)); echo "$name: no result"; continue; fi
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/')
  e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
