#!/usr/bin/env bash
# Starts the program here as on the device: built, copied into an app folder (default /tmp/sellator-app; program data
# System/ and Tools/ live next to the executable), its settings pointed at 127.0.0.1, inside the sandbox
# (stubs/sandbox.sh) with the stand-ins: heating module (candump on PATH), NVS board, DMS box, tool server (serving
# <app>/ServerMoulds), and with SLAVE=1 a slave device on 127.0.0.2; with USB=<folder> that folder is the USB stick
# at /UDisk, seen inside the sandbox only (a root of its own). Display: Xvfb :99, 1024x600, inside the sandbox:
#   nsenter -t "$(pgrep -f Sellator.exe)" -m -n env DISPLAY=:99 import -window root shot.png
# takes a picture. OPC UA actions: one line per action on 127.0.0.1:4840 inside (nsenter the same way).
set -euo pipefail
cd "$(dirname "$0")/.."
app=$(mkdir -p "${1:-/tmp/sellator-app}" && cd "${1:-/tmp/sellator-app}" && pwd)
if [ "${SANDBOX_ACTIVE:-}" != 1 ]; then
    dotnet build tests/Sellator.Tests.vbproj >/dev/null
    cp -r Sellator/bin/Debug/net48/. "$app/"
    mkdir -p "$app/ServerMoulds"
    if [ ! -f "$app/System/FitronTP.ini" ]; then
        # the factory settings, with every side controller and the tool server on this machine
        iconv -f UTF-16 -t UTF-8 Sellator/System/MasterClear/FitronTP.ini |
            sed -e 's/172\.25\.254\.[0-9]*/127.0.0.1/g' -e 's/ToolServerIP="0\.0\.0\.0"/ToolServerIP="127.0.0.1"/' |
            iconv -f UTF-8 -t UTF-16 > "$app/System/FitronTP.ini"
    fi
    if [ -n "${USB:-}" ]; then mkdir -p "$USB"; USB=$(cd "$USB" && pwd); export USB; fi
    exec stubs/sandbox.sh "$0" "$app"
fi
if [ -n "${USB:-}" ] && [ ! -d /UDisk ]; then
    # A root of this sandbox's own: a tmpfs holding every entry of / (bound) and UDisk, the stick folder bound. It is
    # built with the real mount command; the recorder is bound over it again in the new root.
    umount /bin/mount
    r=$STUB_STATE/root
    mkdir "$r" && mount -t tmpfs tmpfs "$r"
    for e in /*; do
        if [ -L "$e" ]; then cp -P "$e" "$r/"
        elif [ -d "$e" ]; then mkdir "$r$e" && mount --rbind "$e" "$r$e"
        else touch "$r$e" && mount --bind "$e" "$r$e"; fi
    done
    mkdir "$r/UDisk" && mount --bind "$USB" "$r/UDisk"
    mount --bind "$STUB_STATE/recorder" "$r/bin/mount"
    exec chroot "$r" sh -c 'cd "$1" && exec stubs/run.sh "$2"' - "$PWD" "$app"
fi
s=stubs
mono $s/NvsBoard/bin/Debug/net48/NvsBoard.exe > "$STUB_STATE/nvs.log" 2>&1 &
mono $s/DmsBox/bin/Debug/net48/DmsBox.exe > "$STUB_STATE/dms.log" 2>&1 &
mono $s/ToolServer/bin/Debug/net48/ToolServer.exe "$app/ServerMoulds" > "$STUB_STATE/toolserver.log" 2>&1 &
if [ "${SLAVE:-}" = 1 ]; then mono $s/SlaveDevice/bin/SlaveDevice.exe > "$STUB_STATE/slave.log" 2>&1 & fi
mount -t tmpfs tmpfs /tmp/.X11-unix   # a display of this sandbox's own
Xvfb :99 -nolock -screen 0 1024x600x24 -nolisten tcp > /dev/null 2>&1 &
sleep 2
DISPLAY=:99 mono "$app/Sellator.exe"
