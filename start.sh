#!/usr/bin/env bash
# Builds the launcher and the stand-in BBS program, serves the stand-in and a version.txt from
# the stand-in patch server, and runs the launcher, which updates beside itself and starts it.
set -eu
cd "$(dirname "$0")"
dotnet build src -nologo -v q
dotnet build stubs/BBSOxygen -nologo -v q
served=stubs/bin/patch
mkdir -p "$served"
cp stubs/BBSOxygen/bin/Debug/net48/BBSOxygen.exe "$served/"
[ -f "$served/version.txt" ] || echo 1.0 > "$served/version.txt"
bash stubs/patch-server.sh start "$served"
# Through cat, so that the output of the program it starts is waited for too.
mono src/bin/Debug/net48/LauncherBBS.exe | cat
