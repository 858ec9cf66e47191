#!/bin/bash
# Starts one of the programs under Mono, after the build (bash .ci/run):
#   ./start.sh mdacfix [folder]     MdacFix.exe, checking the data-access files in folder
#   ./start.sh idep [user pw MS LANG [PSI|-quick]]   IDEP.exe in its base folder (the build output)
#   ./start.sh cn8 [MS LANG [year [code]]]           IDEP.exe -cn8, the stand-alone CN8 browser
# Without a display it runs under a virtual one (xvfb-run).
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
export MONO_IOMAP=all
export MONO_REGISTRY_PATH=${MONO_REGISTRY_PATH:-$ROOT/.run/registry}
export PATH=$ROOT/stubs/bin:$PATH
mkdir -p "$MONO_REGISTRY_PATH"
# Printing goes to CUPS (set up by .ci/run: queue PDF, pages in ~/PDF); start its daemon if it is down.
if command -v cupsd >/dev/null && ! pgrep -x cupsd >/dev/null; then cupsd || true; fi
X=""
[ -n "$DISPLAY" ] || X="xvfb-run -a -s '-screen 0 1280x1024x24'"
program=$1; shift || true
BASE=$ROOT/001_IDEP/src/bin/Debug/net48
case "$program" in
  mdacfix) exec bash -c "$X mono \"$ROOT/003_MdacFix/src/bin/Debug/net48/MdacFix.exe\" \"\$@\"" mdacfix "$@" ;;
  idep) cd "$BASE" && exec bash -c "$X mono IDEP.exe \"\$@\"" idep "$@" ;;
  cn8) cd "$BASE" && exec bash -c "$X mono IDEP.exe -cn8 \"\$@\"" cn8 "$@" ;;
  *) echo "usage: $0 mdacfix [folder] | idep [user pw MS LANG [PSI|-quick]] | cn8 [MS LANG [year [code]]]" >&2; exit 2 ;;
esac
