#!/usr/bin/env bash
# Builds, tests and starts the program under Mono on Linux.
#   ./run.sh test    install what is missing, build everything, run the tests under Xvfb
#   ./run.sh start   build and start the program with the stand-ins (on $DISPLAY, or under Xvfb)
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD

need=()
for p in mono-complete xvfb xauth chromium fonts-ipafont-gothic xdg-utils; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
  echo "installing: ${need[*]}"
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -q && apt-get install -y -q "${need[@]}" >/dev/null
fi
export LANLAVO_BROWSER=${LANLAVO_BROWSER:-/usr/bin/chromium}

build() {
  local log; log=$(mktemp)
  if ! dotnet build "$1" -c Debug -v q -nologo >"$log" 2>&1; then
    grep -E "error" "$log" | sort -u >&2; rm -f "$log"; return 1
  fi
  rm -f "$log"
}

case "${1:-test}" in
  test)
    build tests/LanlaVo.Tests/LanlaVo.Tests.vbproj
    runner=$(ls -d "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net4*/ | tail -1)
    out=$(mktemp)
    set +e
    # -noreset: an X server that resets when its last client leaves refuses connections for a moment,
    # and the first window test could land in that moment after a browser test closed its window.
    xvfb-run -a -s "-screen 0 1600x1000x24 -noreset" mono "$runner/xunit.console.exe" \
      tests/LanlaVo.Tests/bin/Debug/net48/LanlaVo.Tests.dll -parallel none -noappdomain 2>&1 | tee "$out"
    rc=${PIPESTATUS[0]}
    set -e
    total=$(grep -oE "Total: [0-9]+" "$out" | tail -1 | grep -oE "[0-9]+" || echo 0)
    failed=$(grep -oE "Failed: [0-9]+" "$out" | tail -1 | grep -oE "[0-9]+" || echo 0)
    errors=$(grep -oE "Errors: [0-9]+" "$out" | tail -1 | grep -oE "[0-9]+" || echo 0)
    skipped=$(grep -oE "Skipped: [0-9]+" "$out" | tail -1 | grep -oE "[0-9]+" || echo 0)
    echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
    rm -f "$out"
    [ "$rc" -eq 0 ] && [ "$total" -gt 0 ]
    ;;
  start)
    build src/LanlaVo.App/LanlaVoApp.vbproj
    build stubs/LanlaVo.Stubs/LanlaVo.Stubs.vbproj
    # The stand-ins, each on its own port on 127.0.0.1 (see README).
    base=${LANLAVO_STUB_PORT_BASE:-8700}
    data=${LANLAVO_STUB_DATA:-$ROOT/tmp/stubs}
    mkdir -p "$data"
    # The AI relay's address is a setting: the stub host writes it into this profile's settings.json.
    settings="${XDG_DATA_HOME:-$HOME/.local/share}/LanlaVo${LANLAVO_PROFILE:+-$LANLAVO_PROFILE}/settings.json"
    mono stubs/LanlaVo.Stubs/bin/Debug/net48/LanlaVo.Stubs.exe --data "$data" --settings "$settings" \
      jra=$((base + 1)) ipat=$((base + 2)) board=$((base + 3)) relay=$((base + 4)) update=$((base + 5)) >"$data/stubs.log" 2>&1 &
    stubs=$!
    trap 'kill $stubs 2>/dev/null || true' EXIT
    for _ in $(seq 50); do grep -q "^ready relay" "$data/stubs.log" 2>/dev/null && break; sleep 0.2; done
    export LANLAVO_JRA_BASE=http://127.0.0.1:$((base + 1))/
    export LANLAVO_IPAT_BASE=http://127.0.0.1:$((base + 2))/
    export LANLAVO_BOARD_URL=http://127.0.0.1:$((base + 3))/
    export LANLAVO_UPDATE_MANIFEST=${LANLAVO_UPDATE_MANIFEST:-http://127.0.0.1:$((base + 5))/manifest.json}
    cd src/LanlaVo.App/bin/Debug/net48
    if [ -n "${DISPLAY:-}" ]; then mono LanlaVo.exe; else xvfb-run -a -s "-screen 0 1600x1000x24 -noreset" mono LanlaVo.exe; fi
    ;;
  *) echo "usage: $0 test|start" >&2; exit 2 ;;
esac
