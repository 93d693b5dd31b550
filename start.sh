#!/bin/sh
# Usage: ./start.sh UPDATEINFO. Builds AutoUpdate, starts the Google Drive stand-in on 127.0.0.1:8765
# (uploads land in ./drive), and runs AutoUpdate with the given UpdateInfo.txt in this working folder.
root=$(cd "$(dirname "$0")" && pwd)
bin=$root/src/bin/Debug/net48
dotnet build -v q "$root/src" && dotnet build -v q "$root/stubs/DriveStandIn" || exit 1
cp "$root/stubs/GoogleDriveKey.json" "$bin/" && cp "$1" "$bin/UpdateInfo.txt" || exit 1
mkdir -p drive
mono "$root/stubs/DriveStandIn/bin/Debug/net48/DriveStandIn.exe" http://127.0.0.1:8765/ "$PWD/drive" &
stand_in=$!
MONO_IOMAP=all DRIVE_BASE_URI=http://127.0.0.1:8765/drive/v3/ mono "$bin/AutoUpdate.exe"
kill $stand_in
