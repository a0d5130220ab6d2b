#!/usr/bin/env bash
# Builds the whole solution and runs every test assembly under Mono (xunit console runner, Xvfb for WinForms).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build psm.sln -nologo -v q
export MONO_IOMAP=all
XUNIT="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
dlls=()
for t in tests/*/; do
  n=$(basename "$t")
  [ -f "bin/$n.dll" ] && dlls+=("bin/$n.dll")
done
: > /tmp/psm_test.log
rc=0
set +e
for d in "${dlls[@]}"; do   # one assembly a run: Mono crashes when one runner process takes several
  xvfb-run -a mono "$XUNIT" "$d" -noshadow 2>&1 | tee -a /tmp/psm_test.log
  [ "${PIPESTATUS[0]}" -eq 0 ] || rc=1
done
set -e
awk '/Total:/ {for(i=1;i<=NF;i++){if($i=="Total:")t+=$(i+1); if($i=="Failed:")f+=$(i+1); if($i=="Errors:")e+=$(i+1); if($i=="Skipped:")s+=$(i+1)}}
     END {gsub(",","",t); printf "%d passed, %d failed, %d skipped\n", t-f-e-s, f+e, s}' /tmp/psm_test.log
exit $rc
