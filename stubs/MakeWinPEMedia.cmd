#!/usr/bin/env bash
# Stand-in for the Windows ADK's MakeWinPEMedia: MakeWinPEMedia.cmd /UFD [/F] DIR DRIVE
# "formats" the key by emptying DRIVE (a mount point such as /F) and copies DIR/media onto it.
if [ "$1" != "/UFD" ]; then
    echo "usage: MakeWinPEMedia.cmd /UFD [/F] DIR DRIVE" >&2
    exit 1
fi
shift
[ "$1" = "/F" ] && shift
dir=${1//\\//}
drive=${2//\\//}
if [ ! -d "$dir/media" ]; then
    echo "ERROR: $dir/media not found" >&2
    exit 1
fi
if [ -z "$drive" ] || [ ! -d "$drive" ]; then
    echo "ERROR: drive $2 not found" >&2
    exit 1
fi
# The system drive is never a key (the key dialog leaves out C: for the same reason).
if [ "$(realpath "$drive")" = / ]; then
    echo "ERROR: $2 is the system drive" >&2
    exit 1
fi
find "$drive" -mindepth 1 -delete || exit 1
cp -R "$dir/media/." "$drive/" || exit 1
echo "Success"
