#!/usr/bin/env bash
# Lays out the stand-in world and runs one program in it, as a user starts it:
#   stubs/start.sh [obsidian|obsidianpatch]        (default obsidian; the world is $WORLD, default /tmp/obsidian-world)
# win32/ is its WIN32_ROOT (registry entries UODir and PatchURL, the loader stand-in in Windows/), UO/ the game folder,
# web/ the patch server's root. The patch server (python3 -m http.server) and the login server (a TCP listener) run on
# 127.0.0.1 while a program of the world runs; they and the world's programs are ended when this script ends.
set -e
here=$(cd "$(dirname "$0")" && pwd)
repo=$(dirname "$here")
program=${1:-obsidian}
if [ -z "$DISPLAY" ]; then
    exec xvfb-run -a -s "-screen 0 1024x768x24" bash -c 'openbox >/dev/null 2>&1 & exec "$0" "$@"' "$0" "$@"
fi
bin() { echo "$repo/$1/bin/Debug/net48"; }
for exe in 002_obsidian/src/obsidian.exe 001_obsidianpatch/src/obsidianpatch.exe stubs/uopatch/uopatch.exe stubs/uoclient/obsidian.exe; do
    [ -f "$(bin "$(dirname $exe)")/$(basename $exe)" ] || { "$repo/build.sh" >/dev/null; break; }
done
free_port() {
    python3 -c 'import random, socket
while True:
    s, p = socket.socket(), random.randint(1024, 9999)
    try: s.bind(("127.0.0.1", p)); print(p); break
    except OSError: s.close()'
}
http_port=$(free_port); login_port=$(free_port)
while [ "$login_port" = "$http_port" ]; do login_port=$(free_port); done
url=http://127.0.0.1:$http_port/
mkdir -p "${WORLD:=/tmp/obsidian-world}"
world=$(cd "$WORLD" && pwd)
export WIN32_ROOT=$world/win32 MONO_IOMAP=all
UO=$world/UO; web=$world/web; key=$WIN32_ROOT/registry/HKEY_LOCAL_MACHINE/SOFTWARE/Obsidian
mkdir -p "$UO" "$web" "$key" "$WIN32_ROOT/Windows"
printf '1\n%s' "$UO/" > "$key/UODir"
printf '1\n%s' "$url" > "$key/PatchURL"
cp "$(bin stubs/uoclient)/obsidian.exe" "$WIN32_ROOT/Windows/"
# the game folder: obsidian.exe with the Win32 stand-in, and the browser control that obsidianpatch.exe needs
cp "$(bin 002_obsidian/src)"/* "$(bin 001_obsidianpatch/src)/AxSHDocVw.dll" "$UO/"
[ "$program" = obsidian ] || cp "$(bin 001_obsidianpatch/src)/obsidianpatch.exe" "$UO/"
cp "$(bin 002_obsidian/src)/obsidian.exe" "$(bin 001_obsidianpatch/src)/obsidianpatch.exe" "$(bin stubs/uopatch)/uopatch.exe" "$web/"
for f in "$here"/patchserver/*; do
    sed -e "s|@URL@|$url|g" -e "s|@LOGINPORT@|$login_port|g" -e "s|@MAPSIZE@|$(stat -c %s "$here/uopatch/map0.mul")|g" "$f" > "$web/$(basename "$f")"
done
version() { strings -el "$1" | grep -A1 -x FileVersion | tail -n 1; }
version "$web/obsidianpatch.exe" > "$web/versionpatcher.txt"
version "$web/obsidian.exe" > "$web/versionprepatcher.txt"
size=$(grep -v -e '^//' -e '^ *$' "$web/versions.txt" | head -n 1)
[ "$(stat -c %s "$UO/verdata.mul" 2>/dev/null)" = "$size" ] || head -c "$size" /dev/zero > "$UO/verdata.mul"

in_world() { for p in /proc/[0-9]*; do [ "$(readlink "$p/cwd")" = "$UO" ] && echo "${p#/proc/}"; done; true; }
cleanup() { kill $servers $(in_world) 2>/dev/null; true; }
trap cleanup EXIT
trap 'exit 143' TERM INT
(cd "$web" && exec python3 -m http.server --bind 127.0.0.1 "$http_port" >/dev/null 2>&1) &
servers=$!
python3 -c 'import socket, sys
s = socket.create_server(("127.0.0.1", int(sys.argv[1])))
while True: s.accept()[0].close()' "$login_port" &
servers="$servers $!"
until (exec 3<>"/dev/tcp/127.0.0.1/$http_port") 2>/dev/null && (exec 3<>"/dev/tcp/127.0.0.1/$login_port") 2>/dev/null; do sleep 0.1; done

echo "world $world: patch server $url, login server 127.0.0.1:$login_port"
(cd "$UO" && exec mono "$program.exe") & wait $! || true
echo "$program.exe ended"
# obsidian.exe hands over to obsidianpatch.exe and ends: the servers stay up while a program of the world runs
while [ -n "$(in_world)" ]; do sleep 1 & wait $!; done
