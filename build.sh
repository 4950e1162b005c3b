#!/usr/bin/env bash
# Builds both programs and the stand-ins into run/Data, shaped like the game's Data folder.
# "bash build.sh test" then runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
tools=run/Data/tools
mkdir -p "$tools/GenerateFNIS_for_Modders/temporary_logs" "$tools/GenerateFNIS_for_Users/temporary_logs" run/Data/meshes/actors/character/animations run/Data/scripts
gcc -shared -fPIC -O2 -Wall -o run/winfs.so stubs/winfs/winfs.c -ldl
dotnet build -nologo -v q -clp:NoSummary -c Release GenerateFNISforModders/src/GenerateFNISforModders.vbproj -o "$tools/GenerateFNIS_for_Modders"
dotnet build -nologo -v q -clp:NoSummary -c Release GenerateFNISforUsers/src/GenerateFNISforUsers.vbproj -o "$tools/GenerateFNIS_for_Users"
dotnet build -nologo -v q -clp:NoSummary -c Release stubs/hkxcmd/hkxcmd.vbproj -o run/hkxcmd
for program in GenerateFNIS_for_Modders GenerateFNIS_for_Users; do
	cp run/hkxcmd/hkxcmd.exe "$tools/$program/"
	chmod +x "$tools/$program/hkxcmd.exe"
done
cp -r GenerateFNISforModders/data/. "$tools/GenerateFNIS_for_Modders/"
cp -r GenerateFNISforUsers/data/. "$tools/GenerateFNIS_for_Users/"
cp -r GenerateFNISforUsers/meshes/. run/Data/meshes/
if [ "${1:-}" = test ]; then
	dotnet build -nologo -v q -clp:NoSummary tests/GenerateFNIS.Tests.vbproj
	t=tests/bin/Data/tools/GenerateFNIS_for_Users
	xvfb-run -a env MONO_IOMAP=all LD_PRELOAD="$PWD/run/winfs.so" mono $t/xunit.console.exe $t/GenerateFNIS.Tests.dll -parallel none -noappdomain
fi
