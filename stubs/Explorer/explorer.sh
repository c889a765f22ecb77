#!/bin/sh
# Stand-in for explorer.exe on the PATH (build.sh puts it in out/shell as explorer.exe): it runs the
# Explorer stand-in under a copy of the Mono runtime named explorer-mono, so that the process is
# seen by its name as Explorer is ("explore…").
here=$(cd "$(dirname "$0")" && pwd)
exec "$here/explorer-mono" "$here/../explorer.exe" "$@"
