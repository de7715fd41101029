#!/usr/bin/env bash
# Sets up and starts a master and two slave installations on loopback, with the Modbus TCP
# building meter stand-in (stubs/modbus_meter.py) in front of the master.
#   master  http://127.0.0.1:$PORT  (MasterSlave:IsMaster true), meter 127.0.0.1:502, 63 A
#   slaves  http://127.0.0.2:$PORT (32 A) and http://127.0.0.3:$PORT (16 A), one OCPP-J point each
# The master knows its slaves by IP (Galroros rows); each slave's UserSetups row names its own IP
# and the master. Each program runs from its own folder under $RUN with its own punts.db
# (sqlite3 + DataStore/schema.sql), logs and settings on the command line.
#   bash stubs/masterslave_run.sh          build, set up, start; prints what runs where
#   bash stubs/masterslave_run.sh stop     stop what the last start left running
# Stop one program with: kill $(cat $RUN/<master|slave2|slave3>.pid)
# Change the building power: python3 stubs/modbus_meter.py --send $METER_CONTROL "power 10"
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=${RUN:-/tmp/em-masterslave}
PORT=${PORT:-5141}
METER_CONTROL=${METER_CONTROL:-5142}
INTERVAL=${INTERVAL:-3}   # MasterSlave:SlaveToMaster and MasterToSlave, s; timeouts are 3 times it
METER_KW=${METER_KW:-30}  # building power at start: 30 kW on 3 x 400 V = 43 A of the master's 63 A

if [ "${1:-}" = stop ]; then
    for f in "$RUN"/*.pid; do [ -e "$f" ] && kill "$(cat "$f")" 2>/dev/null || true; rm -f "$f"; done
    exit 0
fi

APP="$ROOT/004_aspnetcoreapp/src/aspnetcoreapp"
mkdir -p "$RUN"
dotnet build "$APP/aspnetcoreapp.csproj" -o "$RUN/bin" >"$RUN.build.log" 2>&1 || { cat "$RUN.build.log"; exit 1; }

db() {  # folder, then SQL
    mkdir -p "$RUN/$1"; rm -f "$RUN/$1/punts.db"
    cp "$APP/appsettings.json" "$RUN/$1/"
    sqlite3 "$RUN/$1/punts.db" < "$APP/../DataStore/schema.sql"
    sqlite3 "$RUN/$1/punts.db" "$2"
}
db master "INSERT INTO Installations VALUES (1, 'Master', 63, 63, 0, 'TRIPHASIC', 100, 10);
INSERT INTO EnergyAnalyzers VALUES (1, 1, 'Grid meter', 'CUSTOM', 0, 0, '127.0.0.1', 'MODBUS', 1000, 'TRIPHASIC');
INSERT INTO Galroros VALUES (1, '127.0.0.2', $PORT, 32, 6), (1, '127.0.0.3', $PORT, 16, 6);"
for n in 2 3; do
    amps=$((n == 2 ? 32 : 16))
    db slave$n "INSERT INTO Installations VALUES (1, 'Slave 127.0.0.$n', $amps, $amps, 6, 'TRIPHASIC', 100, 10);
INSERT INTO Points (Id, BoxId, InstallationId, Address, Channel, Protocol, PollingInterval, MaxBoxCurrent) VALUES (1, 'CP$n', 1, 0, 0, 'DORRERIX', 2500, 32);
INSERT INTO Connectors VALUES ('CP$n', 1, 'CP$n', 'R', 6, 32, 0);
INSERT INTO UserSetups (InstallationId, Ip, IsSlave, MasterIp, MasterPort) VALUES (1, '127.0.0.$n', 1, '127.0.0.1', $PORT);"
done

start() {  # folder, address, extra settings
    local dir=$1 ip=$2; shift 2
    (cd "$RUN/$dir" && PATH="$ROOT/stubs/bin:$PATH" STUBS_LOG="$RUN/$dir/stubs.log" exec dotnet "$RUN/bin/aspnetcoreapp.dll" \
        --urls "http://$ip:$PORT" --SerialServer:linux "" --MasterSlave:SlaveToMaster "$INTERVAL" \
        --MasterSlave:MasterToSlave "$INTERVAL" "$@" >"$RUN/$dir/out.log" 2>&1) &
    echo $! >"$RUN/$dir.pid"
}
python3 "$ROOT/stubs/modbus_meter.py" --host 127.0.0.1 --port 502 --power "$METER_KW" --control "$METER_CONTROL" \
    --log "$RUN/meter.log" </dev/null >/dev/null 2>&1 &
echo $! >"$RUN/meter.pid"
start master 127.0.0.1 --MasterSlave:IsMaster true
start slave2 127.0.0.2
start slave3 127.0.0.3
echo "master http://127.0.0.1:$PORT/  slaves http://127.0.0.2:$PORT/Balancer http://127.0.0.3:$PORT/Balancer"
echo "meter 127.0.0.1:502 (control $METER_CONTROL), folders and logs in $RUN"
