#!/usr/bin/env bash
# Starts one of the programs against the demo server, with its own HOME, Mono registry and temp folder under run/.
#   bash start.sh admin [file.aec] | explorer [args] | observer | restart [folders]
set -e
here=$(cd "$(dirname "$0")" && pwd)
run="${RUN_DIR:-$here/run}"
mkdir -p "$run/home" "$run/registry" "$run/tmp"
# The demo server is copied once, so that the changes of a run stay in the run folder.
[ -d "$run/server/dwserver" ] || { mkdir -p "$run/server"; cp -r "$here/stubs/DocuWare.Platform.ServerClient/demo/dwserver" "$run/server/"; }
export HOME="$run/home" MONO_REGISTRY_PATH="$run/registry" MONO_IOMAP=all DW_SERVER_ROOT="$run/server"
export XDG_CONFIG_HOME="$HOME/.config" MAPI_STANDIN_OUTBOX="$run/outbox" OPENER_STANDIN_OUTBOX="$run/opened" TMPDIR="$run/tmp" PATH="$here/out/shell:$PATH"
[ -n "$DISPLAY" ] || xvfb="xvfb-run -a"
prog="$1"; shift || true
case "$prog" in
  admin) exec $xvfb mono "$here/out/ArchivExplorerAdministrator.exe" "$@" ;;
  explorer) exec $xvfb "$here/out/shell/explorer.exe" "$@" ;;
  observer) exec $xvfb mono "$here/out/ArchiveXplorerObserver.exe" ;;
  restart) exec $xvfb mono "$here/out/ArchivExplorerRestart.exe" "$@" ;;
  *) echo "usage: bash start.sh admin [file.aec] | explorer [args] | observer | restart [folders]" >&2; exit 2 ;;
esac
