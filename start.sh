#!/usr/bin/env bash
# Starts PELSAZO the way its users start it: ./start.sh [/DEBUGMODE] [/WINDOWMODE]
# Builds the solution, starts PostgreSQL and loads the databases once (db-setup.sh), makes the
# pseudo-terminal pairs for COM A and COM B, starts the device stand-in and the peripheral-server
# stand-in, and runs the program under Mono from a folder whose whole path is in lower case
# ($PELSAZO_DIR, default /var/tmp/pelsazo). Without a display it starts Xvfb on :99.
set -euo pipefail
HERE="$(cd "$(dirname "$0")" && pwd)"
RUN="${PELSAZO_DIR:-/var/tmp/pelsazo}"
[ "$RUN" = "${RUN,,}" ] || { echo "start.sh: PELSAZO_DIR must be in lower case" >&2; exit 1; }

dotnet build "$HERE/PELSAZO.sln" -nologo -v q >/dev/null
"$HERE/db-setup.sh"

mkdir -p "$RUN/stubs"
OUT="$HERE/src/bin/Debug/net48"
for f in "$OUT"/*; do
    case "$(basename "$f")" in pelsazo.ini) [ -e "$RUN/pelsazo.ini" ] || cp "$f" "$RUN/";; *) cp -r "$f" "$RUN/";; esac
done
cp "$HERE"/stubs/device/bin/Debug/net48/* "$HERE"/stubs/psrv/bin/Debug/net48/* "$RUN/stubs/"
# The Notepad stand-in goes where the program's Shell finds it: executable, in the program folder
# (the working directory), under both names the program calls it by.
install -m 755 "$HERE/stubs/notepad/bin/Debug/net48/notepad.exe" "$RUN/"
ln -sf notepad.exe "$RUN/Notepad.exe"

alive() { [ -f "$RUN/$1.pid" ] || return 1; for p in $(cat "$RUN/$1.pid"); do kill -0 "$p" 2>/dev/null || return 1; done; }
ini() { sed -n "s/^$1=\(.*\)\r\?$/\1/p" "$RUN/pelsazo.ini" | head -1 | tr -d '\r'; }
COMA="$(ini DeviceComA)"; COMB="$(ini DeviceComB)"

if ! alive socat; then
    # A pair ends when the program closes its end; a new pair needs a device stand-in that opens it.
    for f in socat device; do kill $(cat "$RUN/$f.pid" 2>/dev/null) 2>/dev/null || true; rm -f "$RUN/$f.pid"; done
    socat pty,raw,echo=0,link="$RUN/comA" pty,raw,echo=0,link="$RUN/devA" &
    echo $! > "$RUN/socat.pid"
    socat pty,raw,echo=0,link="$RUN/comB" pty,raw,echo=0,link="$RUN/devB" &
    echo $! >> "$RUN/socat.pid"
    sleep 1
fi
if ! alive device; then
    [ -p "$RUN/device.in" ] || mkfifo "$RUN/device.in"
    nohup mono "$RUN/stubs/device.exe" "$RUN/devA" "$RUN/devB" "$RUN/device.in" </dev/null >"$RUN/device.log" 2>&1 &
    echo $! > "$RUN/device.pid"
fi
if ! alive psrv; then
    nohup mono "$RUN/stubs/psrv.exe" "$(ini PSrv_Port)" --ini "$RUN/pelsazo.ini" </dev/null >"$RUN/psrv.log" 2>&1 &
    echo $! > "$RUN/psrv.pid"
fi
if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:99
    pgrep -f "Xvfb :99" >/dev/null || { Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 & sleep 1; }
fi

export MONO_IOMAP=all
export "XCOMM_PORT${COMA:-1}=$RUN/comA" "XCOMM_PORT${COMB:-2}=$RUN/comB"
cd "$RUN"
exec mono "$RUN/pelsazo.exe" "$@"
