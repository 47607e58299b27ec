#!/usr/bin/env bash
# Starts one of the built programs here: bash stubs/run.sh updater|remover|upgrader
# Its working folder is run/ (made beside stubs/), which holds all it writes: %TEMP%, %APPDATA%,
# %LOCALAPPDATA%, the home folder with its Desktop, and the downloads. The stand-ins are on hand
# (stubs/hosts, gpupdate on PATH), and a loopback web server serves the kit in stubs/kit and the
# upgrade zip. Without a display the program runs under Xvfb.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/run
out=bin/Debug/net48
mkdir -p "$run/temp" "$run/appdata" "$run/localappdata" "$run/home/Desktop" "$run/www" \
    "$run/C:/Program Files/Privolix DOT/Update DalnoLio C3D"
# File.Exists looks for the install folder under its whole name, File.Copy writes into the folders.
ln -sfn "C:/Program Files/Privolix DOT/Update DalnoLio C3D" "$run/C:\\Program Files\\Privolix DOT\\Update DalnoLio C3D"
export TEMP=$run/temp APPDATA=$run/appdata LOCALAPPDATA=$run/localappdata HOME=$run/home
export MONO_IOMAP=all PATH=$root/stubs/hosts/path:$PATH

cd "$root/stubs/kit/2026" && rm -f "$run/www/DalnoLioC3D2026.zip" && python3 -m zipfile -c "$run/www/DalnoLioC3D2026.zip" Stnd
cd "$root/stubs/kit/apps" && rm -f "$run/www/apps.zip" && python3 -m zipfile -c "$run/www/apps.zip" Apps
cd "$root" && sed "s|@ROOT@|$root|g" stubs/StandardDesktopConfiguration.ini > "$run/StandardDesktopConfiguration.ini"
cp stubs/kit/update2026.txt stubs/kit/whatsnew.html "$run/www/"
# The upgrade zip holds the built updater and remover, as 003 expects it.
python3 - "$run/www/UpdateDalnoLioC3D.zip" "002_UpdateDalnoLioC3D/src/$out" "001_UpdateDalnoLioC3DRemover/src/$out" <<'PY'
import os, sys, zipfile
with zipfile.ZipFile(sys.argv[1], "w") as upgrade:
    for folder in sys.argv[2:]:
        for name in sorted(set(os.listdir(folder)) - set(upgrade.namelist())):
            upgrade.write(os.path.join(folder, name), name)
PY

python3 -m http.server 8765 --bind 127.0.0.1 --directory "$run/www" > "$run/www.log" 2>&1 &
server=$!
trap 'kill $server' EXIT
until python3 -c 'import urllib.request; urllib.request.urlopen("http://127.0.0.1:8765/")' 2>/dev/null; do sleep 0.2; done

case $1 in
    updater) exe="$root/002_UpdateDalnoLioC3D/src/$out/Update DalnoLio C3D.exe"; ini=-ini=$run/StandardDesktopConfiguration.ini ;;
    remover) exe="$root/001_UpdateDalnoLioC3DRemover/src/$out/Update DalnoLio C3D - Remover.exe"; ini=-ini=$run/StandardDesktopConfiguration.ini ;;
    upgrader) exe="$root/003_UpgradeUpdateDalnoLioC3D/src/$out/Upgrade Update DalnoLio C3D.exe"; ini="-ini=$root/stubs/Upgrade Update DalnoLio C3D.ini" ;;
    *) echo "usage: bash stubs/run.sh updater|remover|upgrader" >&2; exit 2 ;;
esac
cd "$run"
if [ -n "$DISPLAY" ]; then mono "$exe" "$ini"; else xvfb-run -a mono "$exe" "$ini"; fi
