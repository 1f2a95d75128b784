#!/usr/bin/env bash
# Starts the Mobile Cart program (003_MobileCart, ControlApp.Main) on this machine with the stand-ins
# of stubs/: the SQL Server stand-in (TDS on 127.0.0.1:1433, an SQLite file made from
# 003_MobileCart/sql/schema.sql), the LLRP reader stand-in (127.0.0.1:5084) and the sensor I/O board
# stand-in (127.0.0.1:14220). It writes the program's user.config so that SQLConnectionString,
# ImpinjIPAddress, SensorIOIPAddress (the RabbitIO address too) point at 127.0.0.1, with
# SettingsUpgraded True (Mono's first-run Upgrade would blank every string setting), then runs the
# exe under Mono (MONO_IOMAP=all) on $DISPLAY, or under xvfb-run -a where there is no display.
# The stand-ins stop when the program ends.
#
# Files (folder $MOBILECART_DATA, default ~/.mobilecart):
#   mobilecart.sqlite  the database (kept between starts; delete it for a new one)
#   tags.txt           tags the reader reports, one "EPC" or "EPC TID" (hex) a line, read again on change
#   inputs.txt         I/O board inputs: append "0 0" (input 0 active) or "0 1" (released)
#   outputs.log        the outputs the program sets on the I/O board
#   *.log              stand-in consoles
# Environment: MOBILECART_STATION (station id written on a new user.config, default CART01),
# MOBILECART_SQL_PORT (default 1433).
set -euo pipefail
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
DATA="${MOBILECART_DATA:-$HOME/.mobilecart}"
SQL_PORT="${MOBILECART_SQL_PORT:-1433}"
STATION="${MOBILECART_STATION:-CART01}"
BIN="$ROOT/003_MobileCart/src/bin/Debug/net48"
EXE="$BIN/MobileCart.exe"
export MONO_IOMAP=all

if [ ! -f "$EXE" ] || [ ! -f "$ROOT/stubs/LlrpReaderStandIn/bin/Debug/net48/LlrpReaderStandIn.exe" ]; then
  dotnet build "$ROOT/MobileCart.sln" -c Debug
fi
mkdir -p "$DATA"
[ -f "$DATA/tags.txt" ] || printf '# tags the LLRP reader stand-in reports: EPC or "EPC TID" in hex, one a line\n' > "$DATA/tags.txt"
touch "$DATA/inputs.txt"

wait_port() {
  for _ in $(seq 1 100); do
    (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
    sleep 0.2
  done
  echo "stand-in on port $1 did not start" >&2; return 1
}

PIDS=()
stop_all() { for p in "${PIDS[@]}"; do kill "$p" 2>/dev/null || true; done; }
trap stop_all EXIT

stand_in() { # name args...
  local name="$1"; shift
  mono "$ROOT/stubs/$name/bin/Debug/net48/$name.exe" "$@" < /dev/null > "$DATA/$name.log" 2>&1 &
  PIDS+=("$!")
}

stand_in SqlServerStandIn "$SQL_PORT" "$DATA/mobilecart.sqlite" "$ROOT/003_MobileCart/sql/schema.sql"
stand_in LlrpReaderStandIn -p 5084 -f "$DATA/tags.txt"
stand_in IOBoardStandIn --port 14220 --inputs "$DATA/inputs.txt" --log "$DATA/outputs.log"
wait_port "$SQL_PORT"; wait_port 5084; wait_port 14220

# user.config: Mono keeps it under LocalApplicationData in <exe>_Url_<SHA-1 of the exe's file:// URL>.
HASH="$(printf 'file://%s' "$EXE" | sha1sum | cut -d' ' -f1)"
CONF_DIR="${XDG_DATA_HOME:-$HOME/.local/share}/MobileCart/MobileCart.exe_Url_$HASH"
CONF="$CONF_DIR/user.config"
SQL="Data Source=127.0.0.1,$SQL_PORT;Initial Catalog=DravotraGalaxy;User ID=GalaxyStation;Password=station"
if [ ! -f "$CONF" ] || ! grep -q "127.0.0.1,$SQL_PORT" "$CONF"; then
  mkdir -p "$CONF_DIR"
  setting() { printf '      <setting name="%s" serializeAs="String">\n        <value>%s</value>\n      </setting>\n' "$1" "$2"; }
  {
    printf '<?xml version="1.0" encoding="utf-8"?>\n<configuration>\n  <configSections>\n'
    printf '    <sectionGroup name="userSettings" type="System.Configuration.UserSettingsGroup, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089">\n'
    printf '      <section name="Mobile_Cart.My.MySettings" type="System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" requirePermission="false" />\n'
    printf '    </sectionGroup>\n  </configSections>\n  <userSettings>\n    <Mobile_Cart.My.MySettings>\n'
    setting SettingsUpgraded True
    setting StationId "$STATION"
    setting SQLConnectionString "$SQL"
    setting DravotraDBConnString "$SQL"
    setting ImpinjIPAddress 127.0.0.1
    setting SensorIOIPAddress 127.0.0.1
    printf '    </Mobile_Cart.My.MySettings>\n  </userSettings>\n</configuration>\n'
  } > "$CONF"
fi

cd "$BIN"
if [ -n "${DISPLAY:-}" ]; then
  mono MobileCart.exe "$@"
else
  xvfb-run -a mono MobileCart.exe "$@"
fi
