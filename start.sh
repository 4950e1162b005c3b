#!/usr/bin/env bash
# Starts a built program from run/Data: "bash start.sh modders [<list file> [warningignore]]" or
# "bash start.sh users [<key>=<value> ...]". Windows paths work through the stand-in winfs.so.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
case "${1:-}" in
	modders) exe=GenerateFNIS_for_Modders/GenerateFNISforModders.exe ;;
	users) exe=GenerateFNIS_for_Users/GenerateFNISforUsers.exe ;;
	*) echo "usage: bash start.sh modders|users [arguments]" >&2; exit 2 ;;
esac
shift
export MONO_IOMAP=all
run=(env LD_PRELOAD="$here/run/winfs.so" mono "$here/run/Data/tools/$exe" "$@")
if [ -z "${DISPLAY:-}" ]; then run=(xvfb-run -a "${run[@]}"); fi
exec "${run[@]}"
