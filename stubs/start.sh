#!/usr/bin/env bash
# Starts the program on the disk stand-in: builds it, writes the image files, and points the
# DevicePath and VolumePath settings at them in a copy of the program's folder.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
root=$(dirname "$here")
images="$here/images"
run="$here/run"

dotnet build "$root/src/LowLevelFormat.vbproj" -nologo -v q
bash "$here/make-images.sh" "$images"

rm -rf "$run"
cp -r "$root/src/bin/Debug/net48" "$run"
sed -i -e "s|<value>\\\\\\\\.\\\\PhysicalDrive{0}</value>|<value>$images/disk{0}.img</value>|" \
       -e "s|<value>\\\\\\\\.\\\\{0}:</value>|<value>$images/{0}.img</value>|" "$run/LowLevelFormat.exe.config"

# The system volume lies on disk0, so the warning dialog shows that row too.
export SystemDrive=C:
if [ -n "${DISPLAY:-}" ]; then
    exec mono "$run/LowLevelFormat.exe" "$@"
else
    exec xvfb-run -a mono "$run/LowLevelFormat.exe" "$@"
fi
