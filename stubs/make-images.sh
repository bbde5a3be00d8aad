#!/usr/bin/env bash
# Stand-in for real disks and volumes (a disk is a device and is not rebuilt here): writes small
# image files that the DevicePath and VolumePath settings can point at.
#   disk0.img  MBR disk, signature 12345678, a FAT16 and an NTFS partition
#   disk1.img  MBR disk with the same signature and one FAT32 partition
#   disk2.img  empty: "not ready"
#   C.img D.img  the two volumes of disk0, E.img the volume of disk1, F.img a volume on no disk
set -eu
dir=${1:-$(dirname "$0")/images}
mkdir -p "$dir"
cd "$dir"

put() { printf "$2" | dd of="$1" bs=1 seek="$3" conv=notrunc status=none; }
le32() { printf '\\x%02x\\x%02x\\x%02x\\x%02x' $(($1 & 255)) $(($1 >> 8 & 255)) $(($1 >> 16 & 255)) $(($1 >> 24 & 255)); }

# entry IMAGE INDEX TYPE START LENGTH: one primary partition entry of the MBR
entry() {
    local at=$((446 + $2 * 16))
    put "$1" "\\x$3" $((at + 4))
    put "$1" "$(le32 "$4")" $((at + 8))
    put "$1" "$(le32 "$5")" $((at + 12))
}

# boot IMAGE SECTOR NAME OFFSET: a boot sector that names its file system
boot() {
    local at=$(($2 * 512))
    put "$1" '\xeb\x58\x90' "$at"
    put "$1" "$3" $((at + $4))
    put "$1" '\x55\xaa' $((at + 510))
}

disk() {
    rm -f "$1"
    truncate -s $(($2 * 512)) "$1"
    put "$1" "$(le32 0x12345678)" 440
    put "$1" '\x55\xaa' 510
}

disk disk0.img 32768
entry disk0.img 0 06 2048 8192
entry disk0.img 1 07 10240 16384
boot disk0.img 2048 'FAT16   ' 54
boot disk0.img 10240 'NTFS    ' 3

disk disk1.img 16384
entry disk1.img 0 0c 2048 8192
boot disk1.img 2048 'FAT32   ' 82

rm -f disk2.img
: > disk2.img

dd if=disk0.img of=C.img bs=512 skip=2048 count=8192 status=none
dd if=disk0.img of=D.img bs=512 skip=10240 count=16384 status=none
dd if=disk1.img of=E.img bs=512 skip=2048 count=8192 status=none
rm -f F.img
truncate -s $((4096 * 512)) F.img
boot F.img 0 'EXFAT   ' 3
