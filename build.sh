#!/usr/bin/env bash
# Installs what is missing, builds every part into out/, and runs every test project under Xvfb.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
cd "$here"

need=()
for p in mono-complete xvfb xauth tesseract-ocr tesseract-ocr-eng tesseract-ocr-deu ghostscript gcc libx11-dev; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

dotnet build ArchivExplorer.slnx -nologo -v q
# The native stand-ins of the Windows DLLs (stubs/Win32), beside the assemblies that call them.
cc -shared -fPIC -O2 -o out/libuser32.so stubs/Win32/user32.c -lX11
cc -shared -fPIC -O2 -o out/libmapi32.so stubs/Win32/mapi32.c
# explorer.exe on the PATH of start.sh: the Explorer stand-in under a runtime named like Explorer.
mkdir -p out/shell
cp "$(command -v mono-sgen)" out/shell/explorer-mono
install -m 755 stubs/Explorer/explorer.sh out/shell/explorer.exe
# The system's opener (browser, applications for file types) beside it: the stand-in that records what it opens.
install -m 755 stubs/Opener/xdg-open out/shell/xdg-open

packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# Each test run gets its own HOME and Mono registry, so nothing is written outside it; out/shell is on its PATH, as with start.sh.
tmp=$(mktemp -d)
trap 'rm -rf "$tmp"' EXIT
passed=0; failed=0
for t in out/*.Tests.dll; do
  log="$tmp/$(basename "$t").log"
  ( cd out && HOME="$tmp/home" XDG_CONFIG_HOME="$tmp/home/.config" MONO_REGISTRY_PATH="$tmp/registry" MONO_IOMAP=all PATH="$PWD/shell:$PATH" \
      timeout 1200 xvfb-run -a mono "$runner" "$(basename "$t")" -parallel none -noshadow ) 2>&1 | tee "$log" || true
  summary=$(grep -E 'Total: [0-9]+' "$log" | tail -1 || true)
  total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
  bad=$(sed -E 's/.*Errors: ([0-9]+), Failed: ([0-9]+).*/\1+\2/' <<<"$summary")
  if [ -z "$summary" ]; then failed=$((failed + 1)); continue; fi
  failed=$((failed + bad)); passed=$((passed + total - ($bad)))
done
echo "tests: $passed passed, $failed failed"
[ "$failed" -eq 0 ]
