#!/bin/sh
# Safe runner: runs a command in a private mount and network namespace (loopback only) in which
# the device's system commands are stand-ins: /sbin/reboot, /sbin/hwclock, /sbin/ifconfig, /sbin/route, /sbin/ip,
# /bin/date, /bin/sync, /bin/mount, /sbin/dhcpcd and /usr/bin/ntpdate only record their call (and print
# $STUB_STATE/<command>.out if there is one); /usr/bin/gpioset and
# /usr/bin/gpioget are the stubs/bin ones. /RW is a private tmpfs, stubs/bin comes first on PATH.
# Usage: stubs/sandbox.sh <command...>   Inside: STUB_STATE = state dir (tmpfs), calls logged to $STUB_STATE/calls.log.
set -e
stubs=$(cd "$(dirname "$0")" && pwd)
st=/tmp/sellator-sandbox
if [ "$SANDBOX_ACTIVE" = 1 ]; then
    exec "$@"
fi
if [ "$SANDBOX_SETUP" != 1 ]; then
    mkdir -p /RW "$st"
    SANDBOX_SETUP=1 exec unshare -m -n -p -f --kill-child --mount-proc --propagation private "$stubs/sandbox.sh" "$@"
fi

mount -t tmpfs tmpfs "$st"
mkdir -p "$st/bin/up" "$st/bin/wk" "$st/sbin/up" "$st/sbin/wk"
cat > "$st/recorder" <<END
#!/bin/sh
# Stand-in for a system command of the device (stubs/sandbox.sh): records the call and does nothing but print
# $st/<command>.out if a test left one there (e.g. ip.out: the route list of "ip route").
echo "\$0 \$*" >> "$st/calls.log"
if [ -f "$st/\${0##*/}.out" ]; then cat "$st/\${0##*/}.out"; fi
END
chmod +x "$st/recorder"
: > "$st/calls.log"

# Commands that do not exist here go into the overlays' upper dirs; overlays before binds (a later overlay hides a bind).
cp "$stubs/bin/gpioset" "$stubs/bin/gpioget" "$st/bin/up/"
cp "$st/recorder" "$st/bin/up/ntpdate"
cp "$st/recorder" "$st/sbin/up/dhcpcd"
binds=""
for p in /sbin/reboot /sbin/hwclock /sbin/ifconfig /sbin/route /sbin/ip /bin/date /bin/sync /bin/mount; do
    if [ -e "$p" ]; then
        binds="$binds $p"
    else
        cp "$st/recorder" "$st${p%/*}/up/${p##*/}"
    fi
done
mount -t overlay overlay -o lowerdir=/usr/bin,upperdir="$st/bin/up",workdir="$st/bin/wk" /usr/bin
mount -t overlay overlay -o lowerdir=/usr/sbin,upperdir="$st/sbin/up",workdir="$st/sbin/wk" /usr/sbin

ip link set lo up   # lo's 127.0.0.1/8 also serves 127.0.0.2
mount -t tmpfs tmpfs /RW

# Binds follow symlinks (/sbin/reboot covers systemctl, /sbin/ip covers /bin/ip); /bin/mount is in the list last.
for p in $binds; do
    mount --bind "$st/recorder" "$p"
done

export PATH="$stubs/bin:$PATH" STUB_STATE="$st" SANDBOX_ACTIVE=1
unset SANDBOX_SETUP
# Not exec'd: the command must not be PID 1 of the namespace (xvfb-run waits for a signal PID 1 does not get).
"$@"
