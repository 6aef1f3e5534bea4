#!/usr/bin/env bash
# Starts PLCAP.exe under Mono and Xvfb with the stand-ins of stubs/: builds it with the
# resource-service stand-in into run/bin, lays config.ini where the code reads it (run/ is the
# working folder, where Mono with MONO_IOMAP=all places c:\... paths), starts the resource
# service and then the program.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/stubs/ResourceService/ResourceService.vbproj" -o "$root/run/bin" -v q -nologo
cd "$root/run"
mkdir -p c:/KinTai/DataBack
cp bin/config.ini c:/KinTai/DataBack/config.ini
# File streams see c:/KinTai/..., while File.Exists, Directory.Exists and MkDir see the literal
# names, and C:\ is not folded to c:\: links make every form name the same files. config.ini gets
# no link: PLC.Init copies it from DataBack when its literal name is missing.
ln -sfn c: C:
rm -f 'c:\KinTai\config.ini'
for p in KinTai KinTai/DataBack KinTai/Data.kts; do ln -sfn "c:/$p" "c:\\${p//\//\\}"; done
export MONO_IOMAP=all
mono bin/ResourceService.exe & service=$!
trap 'kill $service 2>/dev/null' EXIT
xvfb-run -a mono bin/PLCAP.exe "$@"
