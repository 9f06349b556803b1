#!/usr/bin/env bash
# Stand-in for the Windows ADK's copype: copype.cmd ARCH DIR makes the WinPE working folder
# (DIR/media with Boot, EFI/Boot and a placeholder sources/boot.wim, DIR/mount, DIR/fwfiles).
# It holds no real WinPE image.
dir=${2//\\//}
if [ -z "$dir" ]; then
    echo "usage: copype.cmd ARCH DIR" >&2
    exit 1
fi
if [ -e "$dir" ]; then
    echo "ERROR: Destination directory exists: $dir" >&2
    exit 1
fi
mkdir -p "$dir/media/Boot" "$dir/media/EFI/Boot" "$dir/media/sources" "$dir/mount" "$dir/fwfiles" || exit 1
echo "WinPE $1 (copype stand-in)" > "$dir/media/sources/boot.wim"
echo "Success"
