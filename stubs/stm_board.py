#!/usr/bin/env python3
"""Stand-in for the STM32 interface board on the serial server link (config SerialServer:linux).

The real board sits on a serial port at 115200 baud, exchanges binary cards with the program in
long frames (003 CardsManager / SerialServerClient / Card*.vb) and is the RS485 master of the
charge points and energy meters behind it.  This stand-in opens a pseudo-terminal instead, prints
the slave path (and links it to --link PATH), and acts as the board and the devices behind it:

* ACKs every card it receives with the card's owner and sequence;
* answers the STM RESET command with an STM answer and an IDENTIFICATION card whose 40-byte name
  holds VER[...] and TS[yyyyMMddHHmmss]; answers the other STM, SUI and UPD command cards;
* keeps each PROFILE card and, every PollingTime ms, sends an ANSWER card for that device: a charge
  point answers with its queued station messages (boot, status, authorize, start, meter values,
  stop, heartbeat) or an idle poll, and replies at once to each COMMAND card it is sent; a meter
  answers with the 102-byte register block built from the figures its operator gives;
* sends its own cards one at a time and waits for the program's ACK (resend after --ack-timeout);
* logs every card it receives or sends on one decoded line.

Operator commands come from stdin and from the optional control socket on 127.0.0.1 (--control
PORT; `stm_board.py --send PORT "command"` is a client).  Type `help` for the list.

Python 3 standard library only.  The wire formats follow the program's own encoders/decoders; see
the notes at the card functions below for the places where those disagree.
"""
import argparse
import collections
import datetime
import os
import queue
import select
import signal
import socket
import socketserver
import struct
import sys
import termios
import threading
import time
import tty

# ----------------------------------------------------------------------------------------------
# Frames (003 frame protocol decoder; the long form is what the serial server link encodes)
#   short: 02 | addr u8 | len u8 (0 read as 256) | payload | xor | 04
#   long:  01 | addr u16 BE | len u16 BE | payload | xor | 04        xor = XOR of payload bytes
# ----------------------------------------------------------------------------------------------


def xor_sum(data):
    c = 0
    for b in data:
        c ^= b
    return c


def encode_frame(payload, address=1, long_form=True):
    payload = bytes(payload)
    if long_form:
        head = bytes([1, (address >> 8) & 0xFF, address & 0xFF, (len(payload) >> 8) & 0xFF, len(payload) & 0xFF])
    else:
        if len(payload) > 256 or address > 255:
            raise ValueError("short frame holds at most 256 bytes and address 255")
        head = bytes([2, address, len(payload) & 0xFF])
    return head + payload + bytes([xor_sum(payload), 4])


class FrameDecoder:
    """Byte-wise parser with the program's states: bytes outside a frame are skipped, after the
    checksum any byte other than 04 is skipped until 04; a checksum error drops the frame."""

    def __init__(self):
        self.state = 0
        self.junk = 0

    def feed(self, data):
        """Returns a list of (long_form, address, payload) for each complete frame."""
        out = []
        for b in data:
            s = self.state
            if s == 0:
                if b == 2:
                    self.state, self.long = 1, False
                elif b == 1:
                    self.state, self.long = 10, True
                else:
                    self.junk += 1
            elif s == 1:
                self.addr, self.state = b, 2
            elif s == 2:
                self.left, self.payload = b or 256, bytearray()
                self.state = 3
            elif s == 10:
                self.addr, self.state = b << 8, 11
            elif s == 11:
                self.addr |= b
                self.state = 12
            elif s == 12:
                self.left, self.state = b << 8, 13
            elif s == 13:
                self.left |= b
                self.payload = bytearray()
                self.state = 4 if self.left == 0 else 3
            elif s == 3:
                self.payload.append(b)
                self.left -= 1
                if self.left == 0:
                    self.state = 4
            elif s == 4:
                self.state = 5 if b == xor_sum(self.payload) else 0
            elif s == 5:
                if b == 4:
                    self.state = 0
                    out.append((self.long, self.addr, bytes(self.payload)))
        return out


# ----------------------------------------------------------------------------------------------
# Cards (Card*.vb): little-endian, ticket = 36 bytes UTF-8 NUL-padded
# ----------------------------------------------------------------------------------------------
CARD_TYPES = ["NONE", "IDENTIFICATION", "PROFILE", "COMMAND", "ANSWER", "ACKNOWLEDGE", "SUI_COMMAND",
              "SUI_ANSWER", "UPD_COMMAND", "UPD_ANSWER", "STM_COMMAND", "STM_ANSWER"]
(IDENTIFICATION, PROFILE, COMMAND, ANSWER, ACKNOWLEDGE, SUI_COMMAND, SUI_ANSWER, UPD_COMMAND, UPD_ANSWER,
 STM_COMMAND, STM_ANSWER) = range(1, 12)
STM_ACTIONS = {1: "RESET", 2: "STOP_MONITOR", 3: "START_MONITOR", 4: "UPLOAD_STM_FIRM", 5: "TEST_UARTS",
               6: "SET_DATE_TIME"}
DEVICE_TYPES = {0: "CHARGE_POINT", 1: "METER"}
# IProtocol.PROTOCOLS is not defined in the program yet; assumed order as in SerialServerClient.SetProtocol.
PROTOCOLS = {0: "short frames", 1: "long frames", 2: "Modbus RTU"}
TICKET_LEN = 36


def ticket_bytes(ticket):
    return (ticket or "").encode("utf-8").ljust(TICKET_LEN, b"\0")


def ticket_str(raw):
    return raw.decode("utf-8", "replace").replace("\0", "")


def card_name(t):
    return CARD_TYPES[t] if t < len(CARD_TYPES) else f"TYPE{t}"


def build_ack(owner, seq, cpu_load=None):
    return bytes([ACKNOWLEDGE, owner, seq] + ([] if cpu_load is None else [cpu_load]))


def build_answer(owner, ticket, timeout, payload):
    return bytes([ANSWER, owner, 0]) + ticket_bytes(ticket) + bytes([1 if timeout else 0]) + \
        struct.pack("<H", len(payload)) + bytes(payload)


def build_identification(name, device=0, dev_id=1, owner=0, ticket=""):
    """Follows CardDeviceId.DecodeBin (the program's reader): ticket36, device, id byte, then a
    fixed 40-byte NUL-padded name (total 81 > 61 selects 40); the program never sends this card."""
    raw = name.encode("ascii", "replace")[:40].ljust(40, b"\0")
    return bytes([IDENTIFICATION, owner, 0]) + ticket_bytes(ticket) + bytes([device, dev_id]) + raw


def build_stm_answer(owner, action, ticket, timeout, payload):
    return bytes([STM_ANSWER, owner, 0, action]) + ticket_bytes(ticket) + bytes([1 if timeout else 0]) + \
        struct.pack("<H", len(payload)) + bytes(payload)


def build_sui_answer(owner, ticket, timeout, payload):
    return bytes([SUI_ANSWER, owner, 0]) + ticket_bytes(ticket) + bytes([1 if timeout else 0]) + \
        struct.pack("<H", len(payload)) + bytes(payload)


def build_upd_answer(owner, cpid, ticket, timeout, payload):
    return bytes([UPD_ANSWER, owner, 0, cpid]) + ticket_bytes(ticket) + bytes([1 if timeout else 0]) + \
        struct.pack("<H", len(payload)) + bytes(payload)


def _sized(data, pos):
    n = struct.unpack_from("<H", data, pos)[0]
    return bytes(data[pos + 2:pos + 2 + n])


def parse_card(data):
    """Decodes any card as its program-side encoder writes it (or, for the cards the board sends,
    as the program's decoder reads it).  Returns a dict; raises on a truncated card."""
    t, owner, seq = data[0], data[1], data[2]
    c = {"type": t, "name": card_name(t), "owner": owner, "seq": seq, "raw": bytes(data)}
    if t == ACKNOWLEDGE:
        c["cpu"] = data[3] if len(data) > 3 else None
    elif t == PROFILE:
        # CardProfile.EncodeBin: devtype, address u16, channel, protocol, polling u16, len u16.
        # (CardProfile.DecodeBin skips the channel byte; the encoder is what goes on the wire.)
        c.update(devtype=data[3], address=struct.unpack_from("<H", data, 4)[0], channel=data[6])
        n1 = struct.unpack_from("<H", data, 10)[0] if len(data) >= 12 else -1
        n4 = struct.unpack_from("<H", data, 13)[0] if len(data) >= 15 else -1
        if len(data) == 12 + n1:
            c.update(protocol=data[7], poll=struct.unpack_from("<H", data, 8)[0], payload=bytes(data[12:]))
        elif len(data) == 15 + n4:
            # PROTOCOLS declared as Integer: BinaryWriter writes 4 bytes for it.
            c.update(protocol=struct.unpack_from("<I", data, 7)[0], poll=struct.unpack_from("<H", data, 11)[0],
                     payload=bytes(data[15:]), warn="protocol written as 4 bytes (IProtocol.PROTOCOLS not As Byte)")
        else:
            c.update(protocol=data[7], poll=struct.unpack_from("<H", data, 8)[0], payload=_sized(data, 10),
                     warn=f"length {len(data)} does not match the payload length {n1}")
    elif t == COMMAND:
        c.update(ticket=ticket_str(data[3:39]), payload=_sized(data, 39))
    elif t in (ANSWER, SUI_ANSWER):
        c.update(ticket=ticket_str(data[3:39]), timeout=data[39] == 1, payload=_sized(data, 40))
    elif t == IDENTIFICATION:
        name = data[41:81] if len(data) > 61 else data[41:61]
        c.update(ticket=ticket_str(data[3:39]), device=data[39], id=data[40],
                 devname=bytes(name).decode("ascii", "replace").replace("\0", ""))
    elif t == SUI_COMMAND:
        c.update(cpid=data[3], ticket=ticket_str(data[4:40]), payload=_sized(data, 40))
    elif t == UPD_COMMAND:
        c.update(cpid=data[3], channel=data[4], ticket=ticket_str(data[5:41]), payload=_sized(data, 41))
    elif t == UPD_ANSWER:
        c.update(cpid=data[3], ticket=ticket_str(data[4:40]), timeout=data[40] == 1, payload=_sized(data, 41))
    elif t == STM_COMMAND:
        c.update(action=data[3], ticket=ticket_str(data[4:40]), payload=_sized(data, 40))
    elif t == STM_ANSWER:
        c.update(action=data[3], ticket=ticket_str(data[4:40]), timeout=data[40] == 1, payload=_sized(data, 41))
    return c


def hexs(data, limit=24):
    s = bytes(data[:limit]).hex(" ")
    return s + (f" ..(+{len(data) - limit})" if len(data) > limit else "")


def short_ticket(t):
    return (t[:8] + "..") if t and len(t) > 10 else (t or "-")


# ----------------------------------------------------------------------------------------------
# Charge point payloads (ChargePoint.ProcessCard, CP*.vb EncodeBin/DecodeBin)
#   station -> program  [10, 0] idle | [10, 1, cmd, data..]      (ACTION_REQUEST)
#   program -> station  [11, cmd, data..]   answer to a station request
#   station -> program  [11, 1, cmd]        the station took that answer (ACTION_RESPONSE)
#   program -> station  [12, cmd, data..]   command
#   station -> program  [12, 1, cmd, status, ..]  reply to the command (EXTERNAL_ACTION)
# ----------------------------------------------------------------------------------------------
OCPP = ["Heartbeat", "Authorize", "StartTransaction", "StopTransaction", "BootNotification",
        "DiagnosticsStatusNotification", "FirmwareStatusNotification", "MeterValues", "StatusNotification",
        "ChangeAvailability", "ChangeConfiguration", "RemoteStartTransaction", "RemoteStopTransaction", "Reset",
        "UnlockConnector", "TriggerMessage", "ReserveNow", "GetConfiguration", "CancelReservation",
        "SetChargingProfile", "ClearChargingProfile", "SendLocalList", "GetLocalListVersion", "GetDiagnostics",
        "UpdateFirmware", "ClearCache", "GetCompositeSchedule", "DataTransfer"]
(HEARTBEAT, AUTHORIZE, START_TX, STOP_TX, BOOT, _DIAG, _FW, METER_VALUES, STATUS, CHANGE_AVAIL, CHANGE_CONFIG,
 REMOTE_START, REMOTE_STOP, RESET, UNLOCK, TRIGGER, RESERVE_NOW, GET_CONFIG, CANCEL_RESERVATION, SET_PROFILE,
 CLEAR_PROFILE, SEND_LOCAL_LIST, GET_LOCAL_LIST_VERSION) = range(23)
STATUSES = ["Available", "Preparing", "Charging", "SuspendedEVSE", "SuspendedEV", "Finishing", "Reserved",
            "Unavailable", "Faulted"]
ERRORS = ["ConnectorLockFailure", "EVCommunicationError", "GroundFailure", "HighTemperature", "InternalError",
          "LocalListConflict", "NoError", "OtherError", "OverCurrentFailure", "OverVoltage", "PowerMeterFailure",
          "PowerSwitchFailure", "ReaderFailure", "ResetFailure", "UnderVoltage", "WeakSignal"]
STOP_REASONS = ["EmergencyStop", "EVDisconnected", "HardReset", "Local", "Other", "PowerLoss", "Reboot", "Remote",
                "SoftReset", "UnlockCommand", "DeAuthorized"]
IDTAG_STATUS = ["Accepted", "Blocked", "Expired", "Invalid", "ConcurrentTx"]
TRIGGERS = {1: "BootNotification", 2: "Heartbeat", 3: "MeterValues", 4: "StatusNotification",
            5: "DiagnosticsStatusNotification", 6: "FirmwareStatusNotification"}
PURPOSES = ["ChargePointMaxProfile", "TxDefaultProfile", "TxProfile"]
KINDS = ["Absolute", "Recurring", "Relative"]
KEYS = ["AllowOfflineTxForUnknownId", "AuthorizationCacheEnabled", "AuthorizeRemoteTxRequests", "BlinkRepeat",
        "ClockAlignedDataInterval", "ConnectionTimeOut", "ConnectorPhaseRotation", "ConnectorPhaseRotationMaxLength",
        "GetConfigurationMaxKeys", "HeartbeatInterval", "LightIntensity", "LocalAuthorizeOffline",
        "LocalPreAuthorize", "MaxEnergyOnInvalidId", "MeterValuesAlignedData", "MeterValuesAlignedDataMaxLength",
        "MeterValuesSampledData", "MeterValuesSampledDataMaxLength", "MeterValueSampleInterval",
        "MinimumStatusDuration", "NumberOfConnectors", "ResetRetries", "StopTransactionOnEVSideDisconnect",
        "StopTransactionOnInvalidId", "StopTxnAlignedData", "StopTxnAlignedDataMaxLength", "StopTxnSampledData",
        "StopTxnSampledDataMaxLength", "SupportedFeatureProfiles", "SupportedFeatureProfilesMaxLength",
        "TransactionMessageAttempts", "TransactionMessageRetryInterval", "UnlockConnectorOnEVSideDisconnect",
        "WebSocketPingInterval", "LocalAuthListEnabled", "LocalAuthListMaxLength", "SendLocalListMaxLength",
        "ReserveConnectorZeroSupported", "ChargeProfileMaxStackLevel", "ChargingScheduleAllowedChargingRateUnit",
        "ChargingScheduleMaxPeriods", "ConnectorSwitch3to1PhaseSupported", "MaxChargingProfilesInstalled",
        "SetupModel"]
# CPChangeConfiguration.EncodeBin sends these three keys under other codes; the station reads them back.
KEY_REMAP = {0: "HeartbeatInterval", 1: "MeterValueSampleInterval", 5: "WebSocketPingInterval"}
# CPSampledValue enums used in MeterValues
M_CURRENT_IMPORT, M_ENERGY_IMPORT_REG, M_POWER_IMPORT = 1, 4, 13
U_WH, U_W, U_A = 0, 4, 10
L_OUTLET = 4
MEASURANDS = {1: "Current.Import", 4: "Energy.Active.Import.Register", 13: "Power.Active.Import",
              12: "Power.Active.Export"}
UNITS = {0: "Wh", 4: "W", 10: "A", 11: "V"}


def nm(table, i):
    if isinstance(table, dict):
        return table.get(i, str(i))
    return table[i] if 0 <= i < len(table) else str(i)


def date7(dt=None):
    dt = dt or datetime.datetime.now(datetime.timezone.utc)
    return struct.pack("<HBBBBB", dt.year, dt.month, dt.day, dt.hour, dt.minute, dt.second)


def undate7(b):
    y, mo, d, h, mi, s = struct.unpack_from("<HBBBBB", b, 0)
    return f"{y:04}-{mo:02}-{d:02} {h:02}:{mi:02}:{s:02}" if y else "none"


def tag_bytes(tag, n=20):
    return tag.encode("ascii", "replace")[:n].ljust(n, b"\0")


def tag_str(b):
    return bytes(b).decode("ascii", "replace").replace("\0", "")


def describe_cp(p, from_station):
    """One-line decode of a charge point payload; from_station tells the direction."""
    try:
        return _describe_cp(p, from_station)
    except (IndexError, struct.error):
        return f"short payload [{hexs(p)}]"


def _describe_cp(p, st):
    if not p:
        return "empty payload"
    t = p[0]
    if t == 10 and st:
        if len(p) < 2 or p[1] != 1:
            return "idle poll [10 00]"
        cmd = p[2]
        s = f"request {nm(OCPP, cmd)}"
        if cmd == BOOT:
            ext = tag_str(p[6:70]) if len(p) > 6 else ""
            return s + f" fw={p[3]}.{p[4]}" + (f"#{ext}" if ext else "")
        if cmd == STATUS:
            return s + f" conn={p[3]} {nm(STATUSES, p[12])} {nm(ERRORS, p[11])} at {undate7(p[4:11])}"
        if cmd == AUTHORIZE:
            return s + f" tag={tag_str(p[3:23])}"
        if cmd == START_TX:
            resv, mstart = struct.unpack_from("<HH", p, 11)
            return s + f" conn={p[3]} tag={tag_str(p[15:35])} meterStart={mstart} resv={resv} at {undate7(p[4:11])}"
        if cmd == STOP_TX:
            tx, mstop = struct.unpack_from("<II", p, 11)
            return s + f" conn={p[3]} tx={tx} meterStop={mstop} reason={nm(STOP_REASONS, p[19])} tag={tag_str(p[20:40])}"
        if cmd == METER_VALUES:
            vals = []
            for k in range(3):
                v, m, _loc, u = struct.unpack_from("<IBBB", p, 11 + 7 * k)
                vals.append(f"{nm(MEASURANDS, m)}={v}{nm(UNITS, u)}")
            tx = struct.unpack_from("<I", p, 32)[0]
            return s + f" conn={p[3]} tx={tx} " + " ".join(vals)
        return s
    if t == 10:
        return f"poll [{hexs(p)}]"
    if t == 11 and st:
        return f"takes answer to {nm(OCPP, p[2]) if len(p) > 2 else '?'} ({'ACK' if p[1] == 1 else 'NACK'})"
    if t == 11:
        cmd = p[1]
        s = f"answer {nm(OCPP, cmd)}"
        if cmd == BOOT:
            return s + f" time={undate7(p[2:9])} interval={struct.unpack_from('<H', p, 9)[0]}s"
        if cmd == AUTHORIZE:
            return s + f" {nm(IDTAG_STATUS, p[2])} expiry={undate7(p[3:10])}"
        if cmd == START_TX:
            return s + f" tx={struct.unpack_from('<i', p, 2)[0]} {nm(IDTAG_STATUS, p[6])}"
        if cmd == HEARTBEAT:
            return s + f" time={undate7(p[2:9])}"
        return s
    if t == 12 and st:
        s = f"reply {nm(OCPP, p[2])} status={p[3] if len(p) > 3 else '-'}"
        if p[2] == GET_LOCAL_LIST_VERSION:
            s = f"reply {nm(OCPP, p[2])} version={struct.unpack_from('<I', p, 3)[0]}"
        elif p[2] == GET_CONFIG:
            pairs, pos = [], 3
            while pos + 2 <= len(p):
                pairs.append(f"{nm(KEYS, p[pos])}={tag_str(p[pos + 2:pos + 2 + p[pos + 1]])}")
                pos += 2 + p[pos + 1]
            s = f"reply {nm(OCPP, p[2])} " + (" ".join(pairs) or "no keys")
        return s
    if t == 12:
        cmd = p[1]
        s = f"command {nm(OCPP, cmd)}"
        if cmd == SET_PROFILE:
            pr = parse_set_profile(p)
            per = " ".join(f"[{a}s {lim} {pr['unit']} ph{ph}]" for a, lim, ph in pr["periods"])
            return s + (f" conn={pr['conn']} limit={pr['limit']} {pr['unit']} purpose={nm(PURPOSES, pr['purpose'])}"
                        f" kind={nm(KINDS, pr['kind'])} id={pr['id']} tx={pr['tx']} stack={pr['stack']} periods={per}")
        if cmd == TRIGGER:
            return s + f" conn={p[2]} msg={nm(TRIGGERS, p[3])}"
        if cmd == CHANGE_CONFIG:
            key = p[2]
            seen = f" (read as {KEY_REMAP[key]})" if key in KEY_REMAP else ""
            return s + f" key={nm(KEYS, key)}{seen} value={struct.unpack_from('<I', p, 3)[0]}"
        if cmd == REMOTE_START:
            return s + f" conn={p[2]} tag={tag_str(p[3:24])}"
        if cmd == REMOTE_STOP:
            return s + f" tx={struct.unpack_from('<i', p, 2)[0]}"
        if cmd == RESET:
            return s + f" type={ {1: 'Hard', 2: 'Soft'}.get(p[2], p[2]) }"
        if cmd in (UNLOCK,):
            return s + f" conn={p[2]}"
        if cmd == CHANGE_AVAIL:
            return s + f" conn={p[2]} type={'Operative' if p[3] == 1 else 'Inoperative'}"
        if cmd == RESERVE_NOW:
            return s + f" conn={p[2]} id={struct.unpack_from('<I', p, 10)[0]} tag={tag_str(p[14:35])} expiry={undate7(p[3:10])}"
        if cmd == CANCEL_RESERVATION:
            return s + f" id={struct.unpack_from('<I', p, 2)[0]}"
        if cmd == CLEAR_PROFILE:
            return s + f" id={struct.unpack_from('<I', p, 2)[0]} conn={p[6]} purpose={p[7]} stack={p[8]}"
        if cmd == GET_CONFIG:
            return s + " keys=" + (",".join(nm(KEYS, k) for k in p[2:]) or "all")
        if cmd == SEND_LOCAL_LIST:
            return s + f" version={struct.unpack_from('<I', p, 2)[0]} type={p[6]} entries={p[7]}"
        return s + f" [{hexs(p[2:])}]"
    return f"unknown transaction type [{hexs(p)}]"


def parse_set_profile(p):
    """CPSetChargingProfile.EncodeBin: 12 19 conn id:u32 tx:u32 stack purpose kind recur validFrom7
    validTo7 duration:u32 start7 unit minRate:u32 n, n x (start:u32 limit:u16 phases)."""
    conn, pid, tx, stack, purpose, kind, recur = struct.unpack_from("<BIIBBBB", p, 2)
    unit = "A" if p[40] == 1 else "W"
    n = p[45]
    periods = [struct.unpack_from("<IHB", p, 46 + 7 * k) for k in range(n)]
    return {"conn": conn, "id": pid, "tx": tx, "stack": stack, "purpose": purpose, "kind": kind, "unit": unit,
            "periods": periods, "limit": periods[0][1] if periods else None}


class Connector:
    def __init__(self, n):
        self.n = n
        self.status, self.error = "Available", "NoError"
        self.tx, self.tag = 0, ""
        self.energy = 0.0          # Wh register
        self.pilot = None          # limit of the last SetChargingProfile (A or W), None = none
        self.pilot_unit = "A"
        self.power = None          # operator overrides (W, A); None = derived
        self.current = None
        self.last_sample = self.last_tick = time.monotonic()
        self.reservation = None


class ChargePointSim:
    """One RS485 charge point.  poll() gives what the station says when polled, handle() its reply
    to a payload the program sends it, tick() its own timers."""

    def __init__(self, key, log, connectors=1, fw="2.15", fw_ext="", default_current=16.0, voltage=230.0,
                 phases=1, current_ma=False):
        self.key, self.log = key, log
        self.outbox = collections.deque()
        self.pending_start = collections.deque()   # connectors waiting for their transaction id
        self.pending_auth = collections.deque()    # (connector or None, tag, meterStart)
        self.offline = False
        self.booted = False
        self.hb_interval = 0
        self.sample_interval = 0
        self.ping_interval = 0
        self.last_hb = time.monotonic()
        self.config = {}
        self.local_list_version = 0
        self.setup_model = "1:MID"
        self.fw, self.fw_ext = fw, fw_ext
        self.default_current, self.voltage, self.phases, self.current_ma = default_current, voltage, phases, current_ma
        self.conns = {}
        self.set_connectors(connectors)
        self.queue_boot()

    # ---- station messages ----
    def set_connectors(self, n):
        for k in range(1, n + 1):
            self.conns.setdefault(k, Connector(k))
        for k in [k for k in self.conns if k > n]:
            del self.conns[k]

    def conn(self, n):
        if n not in self.conns:
            raise ValueError(f"charge point {self.key} has no connector {n}")
        return self.conns[n]

    def queue_boot(self):
        major, _, minor = self.fw.partition(".")
        p = bytes([10, 1, BOOT, int(major) & 0xFF, int(minor or 0) & 0xFF, 0])
        if self.fw_ext:
            p += self.fw_ext.encode("ascii", "replace")[:64]
        self.booted = False
        self.outbox.append(p)

    def queue_status(self, c, status=None, error=None):
        if status:
            c.status = status
        if error:
            c.error = error
        self.outbox.append(bytes([10, 1, STATUS, c.n]) + date7() +
                           bytes([ERRORS.index(c.error), STATUSES.index(c.status)]))

    def queue_heartbeat(self):
        self.last_hb = time.monotonic()
        self.outbox.append(bytes([10, 1, HEARTBEAT]))

    def queue_authorize(self, tag, conn=None, meter_start=None):
        self.pending_auth.append((conn, tag, meter_start))
        self.outbox.append(bytes([10, 1, AUTHORIZE]) + tag_bytes(tag))

    def figures(self, c):
        """(power W, energy Wh, current A) the station reports for a connector."""
        charging = c.status == "Charging"
        if not charging:
            cur = 0.0
        elif c.current is not None:
            cur = c.current
        elif c.pilot is not None:
            cur = c.pilot if c.pilot_unit == "A" else c.pilot / (self.voltage * self.phases)
        else:
            cur = self.default_current
        pw = (c.power if c.power is not None else cur * self.voltage * self.phases) if charging else 0.0
        return pw, c.energy, cur

    def queue_meter_values(self, c):
        c.last_sample = time.monotonic()
        pw, en, cur = self.figures(c)
        third = round(cur * 1000) if self.current_ma else round(cur)
        p = bytes([10, 1, METER_VALUES, c.n]) + date7()
        p += struct.pack("<IBBB", max(0, round(pw)), M_POWER_IMPORT, L_OUTLET, U_W)
        p += struct.pack("<IBBB", max(0, round(en)), M_ENERGY_IMPORT_REG, L_OUTLET, U_WH)
        p += struct.pack("<IBBB", max(0, third), M_CURRENT_IMPORT, L_OUTLET, U_A)
        p += struct.pack("<I", c.tx & 0xFFFFFFFF)
        self.outbox.append(p)

    def begin_transaction(self, c, tag, meter_start=None):
        if meter_start is not None:
            c.energy = float(meter_start)
        c.tag = tag
        c.reservation = None
        self.queue_status(c, "Preparing")
        self.pending_start.append(c.n)
        self.outbox.append(bytes([10, 1, START_TX, c.n]) + date7() +
                           struct.pack("<HH", 0, min(65535, round(c.energy))) + tag_bytes(tag))
        self.queue_status(c, "Charging")
        c.last_sample = time.monotonic()

    def end_transaction(self, c, reason="Local"):
        self.outbox.append(bytes([10, 1, STOP_TX, c.n]) + date7() +
                           struct.pack("<II", c.tx & 0xFFFFFFFF, max(0, round(c.energy))) +
                           bytes([STOP_REASONS.index(reason)]) + tag_bytes(c.tag))
        self.queue_status(c, "Finishing")
        c.tx = 0
        self.queue_status(c, "Available")

    # ---- polled / addressed by the program ----
    def poll(self):
        return self.outbox.popleft() if self.outbox else bytes([10, 0])

    def handle(self, p):
        """Reply payload to what the program sends, or None when there is nothing to reply."""
        if not p:
            return None
        if p[0] == 10:
            return self.poll()
        if p[0] == 11:
            self._answer(p)
            return bytes([11, 1, p[1] if len(p) > 1 else 0])
        if p[0] == 12:
            return self._command(p)
        return None

    def _answer(self, p):
        cmd = p[1]
        if cmd == BOOT:
            interval = struct.unpack_from("<H", p, 9)[0] if len(p) >= 11 else 0
            if not self.booted:
                self.booted = True
                self.hb_interval = interval
                self.last_hb = time.monotonic()
                for c in self.conns.values():
                    self.queue_status(c)
        elif cmd == AUTHORIZE and self.pending_auth:
            conn, tag, ms = self.pending_auth.popleft()
            ok = len(p) > 2 and p[2] == 0
            if conn is not None:
                c = self.conns.get(conn)
                if c and ok and not c.tx and c.n not in self.pending_start:
                    self.begin_transaction(c, tag, ms)
                elif not ok:
                    self.log.info(f"CP {self.key}: tag {tag} not accepted ({nm(IDTAG_STATUS, p[2])}), no start")
        elif cmd == START_TX and self.pending_start:
            c = self.conns.get(self.pending_start.popleft())
            if c:
                c.tx = struct.unpack_from("<i", p, 2)[0]
                if p[6] != 0:
                    self.log.info(f"CP {self.key}: start on conn {c.n} answered {nm(IDTAG_STATUS, p[6])}")

    def _each(self, n):
        return list(self.conns.values()) if n in (0, 255) else ([self.conns[n]] if n in self.conns else [])

    def _command(self, p):
        cmd = p[1]
        status = 1
        if cmd == SET_PROFILE:
            pr = parse_set_profile(p)
            for c in self._each(pr["conn"]):
                c.pilot, c.pilot_unit = pr["limit"], pr["unit"]
        elif cmd == CLEAR_PROFILE:
            for c in self._each(p[6]):
                c.pilot = None
        elif cmd == TRIGGER:
            n, msg = p[2], p[3]
            if msg == 1:
                self.queue_boot()
            elif msg == 2:
                self.queue_heartbeat()
            elif msg == 3:
                for c in self._each(n):
                    self.queue_meter_values(c)
            elif msg == 4:
                for c in self._each(n):
                    self.queue_status(c)
            else:
                status = 2          # NotImplemented
        elif cmd == CHANGE_CONFIG:
            key, value = p[2], struct.unpack_from("<I", p, 3)[0]
            if key == 0:
                self.hb_interval = value
            elif key == 1:
                self.sample_interval = value
            elif key == 5:
                self.ping_interval = value
            else:
                self.config[key] = value
        elif cmd == REMOTE_START:
            c = self.conns.get(p[2] or 1)
            if c is None or c.tx or c.status in ("Charging", "Unavailable", "Faulted"):
                status = 0
            else:
                self.begin_transaction(c, tag_str(p[3:24]))
        elif cmd == REMOTE_STOP:
            tx = struct.unpack_from("<i", p, 2)[0]
            found = [c for c in self.conns.values() if c.tx and c.tx == tx]
            status = 1 if found else 0
            for c in found:
                self.end_transaction(c, "Remote")
        elif cmd == RESET:
            for c in self.conns.values():
                if c.tx:
                    self.end_transaction(c, "HardReset" if p[2] == 1 else "SoftReset")
            self.queue_boot()
        elif cmd == UNLOCK:
            status = 1 if p[2] in self.conns else 2
        elif cmd == CHANGE_AVAIL:
            for c in self._each(p[2]):
                if c.tx:
                    status = 2      # Scheduled
                else:
                    self.queue_status(c, "Available" if p[3] == 1 else "Unavailable")
        elif cmd == RESERVE_NOW:
            c = self.conns.get(p[2])
            if c is None or c.status != "Available":
                status = 2          # Occupied
            else:
                status = 3          # Accepted
                c.reservation = struct.unpack_from("<I", p, 10)[0]
                self.queue_status(c, "Reserved")
        elif cmd == CANCEL_RESERVATION:
            rid = struct.unpack_from("<I", p, 2)[0]
            found = [c for c in self.conns.values() if c.reservation == rid]
            status = 1 if found else 0
            for c in found:
                c.reservation = None
                self.queue_status(c, "Available")
        elif cmd == GET_LOCAL_LIST_VERSION:
            return bytes([12, 1, cmd]) + struct.pack("<I", self.local_list_version)
        elif cmd == SEND_LOCAL_LIST:
            self.local_list_version = struct.unpack_from("<I", p, 2)[0]
            status = 0              # Accepted is 0 in SEND_LOCAL_LIST_STATUS
        elif cmd == GET_CONFIG:
            known = {9: str(self.hb_interval), 18: str(self.sample_interval), 33: str(self.ping_interval),
                     20: str(len(self.conns)), 8: str(len(KEYS)), 43: self.setup_model}
            known.update({k: str(v) for k, v in self.config.items()})
            keys = list(p[2:]) or sorted(known)
            out = bytes([12, 1, cmd])
            for k in keys:
                if k in known:
                    v = known[k].encode("ascii")[:255]
                    out += bytes([k, len(v)]) + v
            return out
        else:
            status = 0
        return bytes([12, 1, cmd, status])

    def tick(self):
        now = time.monotonic()
        for c in self.conns.values():
            if c.status == "Charging":
                c.energy += self.figures(c)[0] * (now - c.last_tick) / 3600.0
                if self.sample_interval and now - c.last_sample >= self.sample_interval:
                    self.queue_meter_values(c)
            c.last_tick = now
        if self.booted and self.hb_interval and now - self.last_hb >= self.hb_interval:
            self.queue_heartbeat()

    def describe(self):
        cs = "; ".join(f"conn{c.n} {c.status} tx={c.tx} tag={c.tag or '-'} E={c.energy:.0f}Wh "
                       f"pilot={'-' if c.pilot is None else f'{c.pilot}{c.pilot_unit}'}" for c in self.conns.values())
        return (f"charge point {self.key}: {'OFFLINE ' if self.offline else ''}booted={self.booted} fw={self.fw}"
                f"{'#' + self.fw_ext if self.fw_ext else ''} hb={self.hb_interval}s sample={self.sample_interval}s "
                f"queued={len(self.outbox)} | {cs}")


# ----------------------------------------------------------------------------------------------
# Meter (CGE300.ProcessCard): answer payload = 2 header bytes + 50 registers (big-endian words);
# 32-bit values low word first.  Three-phase: V1..V3 regs 0/2/4 (x10), I1..I3 regs 12/14/16 (x1000),
# P1..P3 regs 18/20/22 (x10); single phase: the same registers for phase 1, the others 0.
# ----------------------------------------------------------------------------------------------
class MeterSim:
    def __init__(self, key, log):
        self.key, self.log = key, log
        self.v, self.i, self.p = [230.0] * 3, [0.0] * 3, None
        self.wiring = "3p"
        self.offline = False

    def powers(self):
        return self.p if self.p is not None else [v * i for v, i in zip(self.v, self.i)]

    def registers(self, count=64):
        regs = [0] * max(count, 24)

        def put(idx, value):
            value = round(value) & 0xFFFFFFFF
            regs[idx], regs[idx + 1] = value & 0xFFFF, value >> 16
        pw = self.powers()
        for k in range(1 if self.wiring == "1p" else 3):
            put(2 * k, self.v[k] * 10)
            put(12 + 2 * k, self.i[k] * 1000)
            put(18 + 2 * k, pw[k] * 10)
        return regs

    def register_bytes(self, start=0, words=50):
        regs = self.registers(start + words)
        return b"".join(struct.pack(">H", r) for r in regs[start:start + words])

    @staticmethod
    def decode(regs, wiring):
        """Figures read back from register bytes as CGE300 reads them."""
        def get(idx):
            if 2 * idx + 4 > len(regs):
                return 0
            lo, hi = struct.unpack_from(">HH", regs, 2 * idx)
            return lo | hi << 16
        if wiring == "1p":
            return f"V={get(0) / 10:g} I={get(12) / 1000:g} P={get(18) / 10:g}"
        return ("V=" + "/".join(f"{get(k) / 10:g}" for k in (0, 2, 4)) + " I=" +
                "/".join(f"{get(k) / 1000:g}" for k in (12, 14, 16)) + " P=" +
                "/".join(f"{get(k) / 10:g}" for k in (18, 20, 22)))

    def describe(self):
        pw = self.powers()
        if self.wiring == "1p":
            fig = f"V={self.v[0]} I={self.i[0]} P={pw[0]:.1f}"
        else:
            fig = f"V={self.v} I={self.i} P={[round(x, 1) for x in pw]}"
        return f"meter {self.key}: {'OFFLINE ' if self.offline else ''}wiring={self.wiring} {fig}"


# ----------------------------------------------------------------------------------------------
# Log, operator commands, control socket
# ----------------------------------------------------------------------------------------------
class Log:
    def __init__(self, quiet=False, path=None):
        self.quiet = quiet
        self.lock = threading.Lock()
        self.file = open(path, "a", buffering=1) if path else None

    def line(self, text, noisy=False):
        if noisy and self.quiet:
            return
        ts = datetime.datetime.now().strftime("%H:%M:%S.%f")[:-3]
        with self.lock:
            for f in (sys.stdout, self.file):
                if f:
                    f.write(f"{ts} {text}\n")
                    f.flush()

    def info(self, text):
        self.line("-- " + text)


def _floats(text, n=3):
    vals = [float(x) for x in text.split(",")]
    return (vals * n)[:n] if len(vals) == 1 else (vals + [0.0] * n)[:n]


def _kv(args):
    out, rest = {}, []
    for a in args:
        if "=" in a:
            k, v = a.split("=", 1)
            out[k.lower()] = v
        else:
            rest.append(a)
    return out, rest


class Operator:
    """Text commands shared by the stand-ins.  `host` supplies get_cp(key, create), get_meter(key,
    create), devices() and extra commands in host.extra_commands (name -> (usage, fn(args)))."""

    USAGE = [
        ("list", "devices and their state"),
        ("start <cp> <conn> <tag> [meterStart]", "present a tag: Authorize, then on Accepted Preparing, StartTransaction, Charging"),
        ("stop <cp> <conn> [reason]", "StopTransaction (reason: Local, EVDisconnected, Remote, ...), Finishing, Available"),
        ("auth <cp> <tag>", "Authorize only"),
        ("status <cp> <conn> <Status> [ErrorCode]", "StatusNotification (Available, Preparing, Charging, SuspendedEV, Faulted, ...)"),
        ("mv <cp> <conn> [power=W] [energy=Wh] [current=A]", "set figures (power/current 'auto' = derived) and send MeterValues now"),
        ("boot <cp> | heartbeat <cp>", "BootNotification / Heartbeat now"),
        ("fw <cp> <major.minor> [ext]", "firmware reported in the next BootNotification"),
        ("connectors <cp> <n>", "number of connectors"),
        ("meter <m> [v=V1,V2,V3] [i=I1,I2,I3] [p=P1,P2,P3|auto] [wiring=3p|1p]", "meter figures (V, A, W; one value = all phases)"),
        ("offline <dev> | online <dev>", "device stops / resumes answering (timeouts)"),
        ("help", "this list"),
    ]

    def __init__(self, host, log):
        self.host, self.log = host, log
        self.lock = host.lock

    def help(self):
        rows = [("<cp>, <m>, <dev>", self.host.key_help)] + self.USAGE + [(u, d) for u, d in [v[0] for v in self.host.extra_commands.values()]]
        return "\n".join(f"  {u:<62} {d}" for u, d in rows)

    def run(self, line):
        args = line.split()
        if not args or args[0].startswith("#"):
            return ""
        cmd, args = args[0].lower(), args[1:]
        try:
            with self.lock:
                return self._run(cmd, args)
        except Exception as e:  # a bad command must not end the stdin or control thread
            return f"error: {type(e).__name__}: {e}"

    def _run(self, cmd, a):
        h = self.host
        if cmd == "help":
            return self.help()
        if cmd in h.extra_commands:
            return h.extra_commands[cmd][1](a)
        if cmd == "list":
            return "\n".join(h.devices()) or "no devices"
        if cmd in ("offline", "online"):
            dev = h.get_cp(a[0], False) or h.get_meter(a[0], False)
            if dev is None:
                raise ValueError(f"no device {a[0]}")
            dev.offline = cmd == "offline"
            return f"ok: {a[0]} {cmd}"
        if cmd == "meter":
            m = h.get_meter(a[0], True)
            kv, _ = _kv(a[1:])
            if "v" in kv:
                m.v = _floats(kv["v"])
            if "i" in kv:
                m.i = _floats(kv["i"])
            if "p" in kv:
                m.p = None if kv["p"] == "auto" else _floats(kv["p"])
            if "wiring" in kv:
                if kv["wiring"] not in ("3p", "1p"):
                    raise ValueError("wiring is 3p or 1p")
                m.wiring = kv["wiring"]
            return "ok: " + m.describe()
        cp = h.get_cp(a[0], cmd in ("fw", "connectors")) if a else None
        if cp is None:
            raise ValueError(f"unknown command or no charge point: {cmd} {' '.join(a)}")
        if cmd == "start":
            c = cp.conn(int(a[1]))
            if c.tx or c.n in cp.pending_start:
                raise ValueError(f"connector {c.n} already has a transaction")
            cp.queue_authorize(a[2], c.n, int(a[3]) if len(a) > 3 else None)
            return f"ok: Authorize {a[2]} queued on {cp.key}/{c.n}; the start follows when accepted"
        if cmd == "stop":
            c = cp.conn(int(a[1]))
            reason = a[2] if len(a) > 2 else "Local"
            if reason not in STOP_REASONS:
                raise ValueError(f"reason is one of {', '.join(STOP_REASONS)}")
            if not c.tx and c.n not in cp.pending_start:
                raise ValueError(f"connector {c.n} has no transaction")
            if not c.tx:
                raise ValueError(f"connector {c.n} still waits for its transaction id")
            tx = c.tx
            cp.end_transaction(c, reason)
            return f"ok: StopTransaction tx={tx} queued"
        if cmd == "auth":
            cp.queue_authorize(a[1])
            return "ok: Authorize queued"
        if cmd == "status":
            c = cp.conn(int(a[1]))
            if a[2] not in STATUSES or (len(a) > 3 and a[3] not in ERRORS):
                raise ValueError(f"status is one of {', '.join(STATUSES)}; error one of {', '.join(ERRORS)}")
            cp.queue_status(c, a[2], a[3] if len(a) > 3 else "NoError")
            return "ok: StatusNotification queued"
        if cmd == "mv":
            c = cp.conn(int(a[1]))
            kv, _ = _kv(a[2:])
            if "power" in kv:
                c.power = None if kv["power"] == "auto" else float(kv["power"])
            if "current" in kv:
                c.current = None if kv["current"] == "auto" else float(kv["current"])
            if "energy" in kv:
                c.energy = float(kv["energy"])
            cp.queue_meter_values(c)
            pw, en, cur = cp.figures(c)
            return f"ok: MeterValues queued power={pw:.0f}W energy={en:.0f}Wh current={cur:.1f}A tx={c.tx}"
        if cmd == "boot":
            cp.queue_boot()
            return "ok: BootNotification queued"
        if cmd == "heartbeat":
            cp.queue_heartbeat()
            return "ok: Heartbeat queued"
        if cmd == "fw":
            cp.fw = a[1]
            cp.fw_ext = " ".join(a[2:])
            return "ok: " + cp.describe()
        if cmd == "connectors":
            cp.set_connectors(int(a[1]))
            return "ok: " + cp.describe()
        raise ValueError(f"unknown command {cmd} (try help)")


def serve_control(port, operator, log):
    """Line-based control socket on 127.0.0.1: one command a line, the answer then an empty line."""
    class Handler(socketserver.StreamRequestHandler):
        def handle(self):
            for raw in self.rfile:
                line = raw.decode("utf-8", "replace").strip()
                if not line:
                    continue
                log.line(f"CTL {line}")
                out = operator.run(line)
                self.wfile.write((out.rstrip("\n") + "\n\n").encode())

    socketserver.ThreadingTCPServer.allow_reuse_address = True
    srv = socketserver.ThreadingTCPServer(("127.0.0.1", port), Handler)
    srv.daemon_threads = True
    threading.Thread(target=srv.serve_forever, daemon=True).start()
    log.info(f"control socket on 127.0.0.1:{port}")
    return srv


def send_control(port, commands):
    """Client for the control socket: sends each command, prints each answer."""
    with socket.create_connection(("127.0.0.1", port), timeout=10) as s:
        f = s.makefile("rwb")
        rc = 0
        for cmd in commands:
            f.write((cmd + "\n").encode())
            f.flush()
            lines = []
            for raw in f:
                text = raw.decode().rstrip("\n")
                if not text:
                    break
                lines.append(text)
            print("\n".join(lines))
            rc = rc or any(x.startswith("error") for x in lines)
        return 1 if rc else 0


def read_stdin(operator, log, stop):
    for raw in sys.stdin:
        line = raw.strip()
        if line in ("quit", "exit"):
            stop.set()
            return
        out = operator.run(line)
        if out:
            print(out, flush=True)


def open_pty(link, log):
    """Opens a pty in raw mode at 115200 baud; returns (master fd, slave fd, slave path).  The slave
    stays open here, so the program can close and reopen it without the master seeing EIO."""
    master, slave = os.openpty()
    tty.setraw(slave)
    attrs = termios.tcgetattr(slave)
    attrs[4] = attrs[5] = termios.B115200
    termios.tcsetattr(slave, termios.TCSANOW, attrs)
    os.set_blocking(master, False)
    path = os.ttyname(slave)
    if link:
        if os.path.lexists(link):
            if not os.path.islink(link):
                raise SystemExit(f"--link {link} exists and is not a symbolic link")
            os.unlink(link)
        os.symlink(path, link)
    print(path, flush=True)
    if link:
        log.info(f"{link} -> {path}")
    return master, slave, path


def check_loopback(host):
    if not host.startswith("127."):
        raise SystemExit("only 127.0.0.0/8 addresses are allowed")


# ----------------------------------------------------------------------------------------------
# The board
# ----------------------------------------------------------------------------------------------
class Board:
    def __init__(self, args, log):
        self.args, self.log = args, log
        self.lock = threading.RLock()
        self.wlock = threading.Lock()
        self.stop = threading.Event()
        self.master, self.slave, self.path = open_pty(args.link, log)
        self.decoder = FrameDecoder()
        self.txq = queue.Queue()
        self.seq = 1
        self.awaiting = None            # (owner, seq) of the card in flight
        self.acked = threading.Event()
        self.host_present = False
        self.missed = 0
        self.monitor = True
        self.profiles = {}              # owner -> profile dict (+ "due", "pending")
        self.cps, self.meters = {}, {}
        self.clock_offset = datetime.timedelta(0)
        if args.clock:
            self.clock_offset = datetime.datetime.strptime(args.clock, "%Y%m%d%H%M%S") - datetime.datetime.now()
        self.uarts = [1, 1, 1, 1, 1]
        self.last_rx = None
        self.upd = {"bm_sum": 0, "info": None, "blocks": {}, "sum": 0, "last_block": None}
        self.key_help = "device Id (the profile owner, Points.Id / EnergyAnalyzers.Id) or @address"
        self.extra_commands = {
            "ident": (("ident", "send an IDENTIFICATION card now"), self.cmd_ident),
            "clock": (("clock [yyyyMMddHHmmss]", "show / set the board clock (the TS[...] it reports)"), self.cmd_clock),
            "uarts": (("uarts r0,r1,r2,r3,r4", "TEST_UARTS results (0 NOT_TESTED, 1 OK, 2 FAILED)"), self.cmd_uarts),
        }

    # ---- devices ----
    def _key(self, ref):
        if ref.startswith("@"):
            addr = int(ref[1:])
            for owner, p in self.profiles.items():
                if p["address"] == addr:
                    return owner
            raise ValueError(f"no profile with address {addr}")
        return int(ref)

    def get_cp(self, ref, create):
        k = self._key(ref)
        if k not in self.cps and create and k not in self.meters:
            a = self.args
            self.cps[k] = ChargePointSim(k, self.log, a.connectors, a.fw, a.fw_ext, a.default_current, a.voltage,
                                         a.phases, a.current_ma)
        return self.cps.get(k)

    def get_meter(self, ref, create):
        k = self._key(ref)
        if k not in self.meters and create and k not in self.cps:
            self.meters[k] = MeterSim(k, self.log)
        return self.meters.get(k)

    def devices(self):
        out = []
        for k in sorted(set(self.cps) | set(self.meters) | set(self.profiles)):
            p = self.profiles.get(k)
            prof = (f"profile {DEVICE_TYPES.get(p['devtype'], p['devtype'])} @{p['address']} ch{p['channel']} "
                    f"{nm(PROTOCOLS, p['protocol'])} every {p['poll']}ms") if p else "no profile"
            dev = self.cps.get(k) or self.meters.get(k)
            out.append(f"{k}: {prof} | {dev.describe() if dev else '-'}")
        return out

    def cmd_ident(self, a):
        self.send_identification()
        return "ok: IDENTIFICATION queued"

    def cmd_clock(self, a):
        if a:
            self.clock_offset = datetime.datetime.strptime(a[0], "%Y%m%d%H%M%S") - datetime.datetime.now()
        return f"board clock {self.now():%Y-%m-%d %H:%M:%S}"

    def cmd_uarts(self, a):
        vals = [int(x) for x in a[0].split(",")]
        self.uarts = (vals + [0] * 5)[:5]
        return f"ok: uarts {self.uarts}"

    def now(self):
        return datetime.datetime.now() + self.clock_offset

    # ---- link ----
    def write(self, data):
        with self.wlock:
            try:
                os.write(self.master, data)
            except BlockingIOError:
                self.log.info("pty full (nobody reads the port): frame dropped")

    def enqueue(self, card, note=""):
        self.txq.put((bytearray(card), note))

    def log_card(self, direction, c, note="", noisy=False):
        self.log.line(f"{direction} {self.card_text(c)}{' ' + note if note else ''}", noisy)

    def card_text(self, c):
        t = c["type"]
        s = f"{c['name']} owner={c['owner']} seq={c['seq']}"
        if t == ACKNOWLEDGE:
            return s + (f" cpu={c['cpu']}" if c["cpu"] is not None else "")
        if t == PROFILE:
            s += (f" {DEVICE_TYPES.get(c['devtype'], c['devtype'])} addr={c['address']} ch={c['channel']} "
                  f"proto={nm(PROTOCOLS, c['protocol'])}({c['protocol']}) poll={c['poll']}ms payload=[{hexs(c['payload'])}]")
            return s + (f" WARNING {c['warn']}" if c.get("warn") else "")
        if "ticket" in c:
            s += f" ticket={short_ticket(c['ticket'])}"
        if t == IDENTIFICATION:
            return s + f" device={c['device']} id={c['id']} name='{c['devname']}'"
        if c.get("timeout"):
            s += " TIMEOUT"
        if t in (STM_COMMAND, STM_ANSWER):
            s += f" {STM_ACTIONS.get(c['action'], c['action'])}"
        if "cpid" in c:
            s += f" cp={c['cpid']}"
        if "channel" in c:
            s += f" ch={c['channel']}"
        pl = c.get("payload", b"")
        if t in (COMMAND, ANSWER) and pl:
            kind = self.profiles.get(c["owner"], {}).get("devtype", 0 if c["owner"] in self.cps else None)
            if kind == 1 or c["owner"] in self.meters:
                m = self.meters.get(c["owner"])
                return s + f" meter {len(pl)} bytes " + MeterSim.decode(pl[2:], m.wiring if m else "3p")
            return s + " " + describe_cp(pl, t == ANSWER)
        if t in (SUI_COMMAND, SUI_ANSWER) and pl:
            return s + f" text={pl.lstrip(bytes([20])).decode('latin-1')!r}"
        if t in (UPD_COMMAND, UPD_ANSWER) and pl:
            return s + f" [{hexs(pl, 12)}]"
        if pl:
            return s + f" [{hexs(pl)}]"
        return s

    def sender(self):
        a = self.args
        while not self.stop.is_set():
            try:
                card, note = self.txq.get(timeout=0.2)
            except queue.Empty:
                continue
            if not self.host_present:
                continue
            card[2] = self.seq
            self.seq = 1 if self.seq == 255 else self.seq + 1
            c = parse_card(card)
            noisy = note == "quiet"
            if note in ("poll", "quiet") and card[1] in self.profiles:
                self.profiles[card[1]]["pending"] = False
            for attempt in range(a.retries + 1):
                self.acked.clear()
                self.awaiting = (card[1], card[2])
                self.write(encode_frame(card, 1))
                self.log_card("TX", c, "(resend)" if attempt else "", noisy and not attempt)
                if self.acked.wait(a.ack_timeout):
                    self.missed = 0
                    break
            else:
                self.awaiting = None
                self.missed += 1
                self.log.line(f"!! no ACK for {c['name']} owner={c['owner']} seq={c['seq']}: dropped")
                with self.lock:
                    self.requeue(card, note)
                if self.missed >= a.max_missed:
                    self.host_lost()
            self.awaiting = None

    def host_lost(self):
        with self.lock:
            self.host_present = False
            self.missed = 0
            self.drain()
            termios.tcflush(self.slave, termios.TCIFLUSH)
        self.log.info("the program does not ACK: polling paused until it writes again")

    def reader(self):
        while not self.stop.is_set():
            r, _, _ = select.select([self.master], [], [], 0.2)
            if not r:
                continue
            try:
                data = os.read(self.master, 65536)
            except (BlockingIOError, OSError):
                time.sleep(0.1)
                continue
            if not data:
                continue
            if not self.host_present:
                self.host_present = True
                self.log.info("the program is on the port")
            for long_form, addr, payload in self.decoder.feed(data):
                try:
                    self.on_card(payload)
                except Exception as e:  # keep reading whatever one card holds
                    self.log.line(f"RX ?? card not handled [{hexs(payload)}]: {type(e).__name__}: {e}")
            if self.decoder.junk:
                self.log.line(f"RX {self.decoder.junk} bytes outside frames skipped")
                self.decoder.junk = 0

    def on_card(self, data):
        c = parse_card(data)
        t, owner, seq = c["type"], c["owner"], c["seq"]
        if t == ACKNOWLEDGE:
            aw = self.awaiting
            ours = aw is not None and aw == (owner, seq)
            self.log_card("RX", c, "" if ours else "(unexpected ACK)", noisy=ours)
            if ours:
                self.acked.set()
            return
        if self.args.drop_acks > 0 and seq != 0:  # a queued card: the program sends it again after its timeout
            self.args.drop_acks -= 1
            self.log_card("RX", c, "(ACK withheld)")
            return
        dup = self.last_rx == data
        self.last_rx = bytes(data)
        self.log_card("RX", c, "(repeated: ACK only)" if dup else "")
        self.write(encode_frame(build_ack(owner, seq, self.args.cpu_load), 1))
        self.log_card("TX", parse_card(build_ack(owner, seq, self.args.cpu_load)), noisy=True)
        if dup:
            return
        with self.lock:
            if t == PROFILE:
                self.on_profile(c)
            elif t == COMMAND:
                self.on_command(c)
            elif t == STM_COMMAND:
                self.on_stm(c)
            elif t == SUI_COMMAND:
                self.on_sui(c)
            elif t == UPD_COMMAND:
                self.on_upd(c)
            else:
                self.log.info(f"{c['name']} from the program is not handled by a board")

    # ---- cards from the program ----
    def on_profile(self, c):
        owner = c["owner"]
        p = {k: c[k] for k in ("devtype", "address", "channel", "protocol", "poll", "payload")}
        p["due"] = time.monotonic() + p["poll"] / 1000.0
        p["pending"] = False
        known = owner in self.profiles
        self.profiles[owner] = p
        if p["devtype"] == 0:
            self.meters.pop(owner, None)
            self.get_cp(str(owner), True)
        elif p["devtype"] == 1:
            self.cps.pop(owner, None)
            self.get_meter(str(owner), True)
        if not p["poll"]:
            self.log.info(f"profile {owner} has polling time 0: not polled")
        self.log.info(f"profile {owner} {'updated' if known else 'kept'} ({len(self.profiles)} devices)")

    def on_command(self, c):
        owner = c["owner"]
        cp = self.cps.get(owner)
        if owner not in self.profiles or cp is None:
            self.log.info(f"COMMAND for owner {owner} without a charge point profile: timeout answer")
            self.enqueue(build_answer(owner, c["ticket"], True, b""))
            return
        if cp.offline:
            self.enqueue(build_answer(owner, c["ticket"], True, b""))
            return
        reply = cp.handle(c["payload"])
        if reply is not None:
            self.enqueue(build_answer(owner, c["ticket"], False, reply))

    def on_stm(self, c):
        action, owner, ticket = c["action"], c["owner"], c["ticket"]
        payload = b""
        if action == 1:
            self.drain()
        if action == 5:
            payload = bytes(self.uarts)
        elif action == 6 and len(c["payload"]) >= 12:
            y, mo, d, h, mi, s = struct.unpack_from("<6H", c["payload"], 0)
            self.clock_offset = datetime.datetime(y, mo, d, h, mi, s) - datetime.datetime.now()
            self.log.info(f"board clock set to {self.now():%Y-%m-%d %H:%M:%S}")
        elif action == 4:
            self.log.info("UPLOAD_STM_FIRM accepted; the board's own firmware upload that follows is not emulated")
        self.enqueue(build_stm_answer(owner, action, ticket, False, payload))
        if action == 2:
            self.monitor = False
            self.log.info("monitor stopped: devices are not polled")
        elif action == 3:
            self.monitor = True
            self.log.info("monitor started: polling again")
        elif action == 1:
            self.profiles.clear()
            self.log.info("reset: profiles dropped, sending IDENTIFICATION")
            self.send_identification()

    def requeue(self, card, note):
        """A station message whose card was dropped goes back to the front of its outbox."""
        cp = self.cps.get(card[1])
        if note == "poll" and cp and card[0] == ANSWER and card[42:44] == bytes([10, 1]):
            cp.outbox.appendleft(bytes(card[42:]))

    def drain(self):
        while not self.txq.empty():
            self.requeue(*self.txq.get_nowait())
        for p in self.profiles.values():
            p["pending"] = False

    def send_identification(self):
        name = f"IO485 VER[{self.args.stm_version}] TS[{self.now():%Y%m%d%H%M%S}]"
        self.enqueue(build_identification(name[:40]))

    def on_sui(self, c):
        cp, ticket, owner = self.cps.get(c["cpid"]), c["ticket"], c["owner"]
        if cp is None or cp.offline or c["cpid"] not in self.profiles:
            self.enqueue(build_sui_answer(owner, ticket, True, b""))
            return
        text = c["payload"].lstrip(bytes([20])).decode("latin-1")
        addr = self.profiles[c["cpid"]]["address"]
        self.enqueue(build_sui_answer(owner, ticket, False, f"CP-{addr}: {text} -> OK\r\n".encode("latin-1")))

    def on_upd(self, c):
        cpid, owner, ticket, p = c["cpid"], c["owner"], c["ticket"], c["payload"]
        if cpid and (cpid not in self.cps or self.cps[cpid].offline or cpid not in self.profiles):
            self.enqueue(build_upd_answer(owner, cpid, ticket, True, b""))
            return
        reply = self.upd_reply(cpid, p)
        self.enqueue(build_upd_answer(owner, cpid, ticket, False, reply))

    def upd_reply(self, cpid, p):
        """Answers the updaters wait for (BaremetalUpdater / LinuxUpdater via TelnetClient)."""
        u = self.upd
        if not p:
            return b""
        if p[0] == 0x77 and len(p) > 1:                         # Linux file update ('w')
            sub = p[1]
            if sub == 1:                                        # FILE_INFO
                comp, length, pages = struct.unpack_from("<BiH", p, 2)
                pos, fields = 9, []
                for _ in range(3):
                    n = p[pos]
                    fields.append(p[pos + 1:pos + 1 + n].decode("latin-1"))
                    pos += 1 + n
                u.update(info={"comp": comp, "length": length, "pages": pages, "name": fields[0],
                               "remote": fields[1], "version": fields[2]}, blocks={}, sum=0, last_block=None)
                self.log.info(f"UPD linux file info {u['info']}")
            elif sub == 2:                                      # FILE_DATA
                block, n = struct.unpack_from("<HH", p, 2)
                data = p[6:6 + n]
                if block not in u["blocks"]:
                    u["sum"] = (u["sum"] + sum(data)) & 0xFFFFFFFF
                u["blocks"][block] = data
                u["last_block"] = block
            elif sub == 3:                                      # FILE_UPDATE
                self.finish_linux_file()
            elif sub == 4:                                      # FILE_VERSION_REQ
                return bytes([0x77, 0x84, 0]) + self.args.cp_file_version.encode("latin-1")
            elif sub == 5:                                      # CONFIRM_REQ
                kind = p[2]
                ok = u["info"] is not None
                if kind == 2:
                    block, total = struct.unpack_from("<HI", p, 3)
                    ok = ok and block == u["last_block"] and total == u["sum"]
                return bytes([0x77, 0x85, kind, 6 if ok else 21])
            return bytes([0x77, sub, 6])
        cmd = p[0]
        if cmd == 0x53:                                         # 'S' page, broadcast
            u["bm_sum"] = (u["bm_sum"] + sum(p[1:])) & 0xFFFFFFFF
            return bytes([cmd, 0, 1])
        if cmd == 0x54:                                         # 'T' section, size
            u["bm_sum"] = 0
            sec, size = struct.unpack_from("<Bi", p, 1)
            self.log.info(f"UPD bare metal: section {sec}, {size} bytes to CP {cpid}")
            return bytes([cmd, 0, 1])
        if cmd == 0x43:                                         # 'C' checksum: echo what arrived
            return bytes([cmd, 0]) + struct.pack("<I", u["bm_sum"])
        return bytes([cmd, 0, 1])                               # 0x0F, '#', 'F', others

    def finish_linux_file(self):
        u = self.upd
        info = u["info"] or {}
        data = b"".join(u["blocks"][k] for k in sorted(u["blocks"]))
        self.log.info(f"UPD linux FILE_UPDATE: {info.get('name')} {len(data)} bytes in {len(u['blocks'])} blocks "
                      f"(announced {info.get('length')}), sum {u['sum']}")
        if self.args.upd_dir and info.get("name"):
            os.makedirs(self.args.upd_dir, exist_ok=True)
            path = os.path.join(self.args.upd_dir, os.path.basename(info["name"]))
            with open(path, "wb") as f:
                f.write(data)
            self.log.info(f"UPD file written to {path}")

    # ---- polling ----
    def scheduler(self):
        while not self.stop.is_set():
            time.sleep(0.05)
            now = time.monotonic()
            try:
                self.schedule(now)
            except Exception as e:  # keep polling the other devices
                self.log.line(f"!! scheduler: {type(e).__name__}: {e}")

    def schedule(self, now):
        with self.lock:
            for cp in self.cps.values():
                cp.tick()
            if not (self.host_present and self.monitor):
                return
            for owner, p in self.profiles.items():
                if not p["poll"] or p["pending"] or now < p["due"]:
                    continue
                p["due"] = now + p["poll"] / 1000.0
                p["pending"] = True
                card = self.poll_answer(owner, p)
                quiet = card[39] == 0 and (p["devtype"] == 1 or card[42:] == bytes([10, 0]))
                self.enqueue(card, "quiet" if quiet else "poll")

    def poll_answer(self, owner, p):
        if p["devtype"] == 1:
            m = self.get_meter(str(owner), True)
            if m.offline:
                return build_answer(owner, "", True, b"")
            pl = p["payload"]
            start = struct.unpack_from("<H", pl, 0)[0] if len(pl) >= 2 else 0
            words = pl[2] if len(pl) >= 3 else 50
            return build_answer(owner, "", False, bytes([p["address"] & 0xFF, 3]) + m.register_bytes(start, words))
        cp = self.get_cp(str(owner), True)
        if cp is None:
            return build_answer(owner, "", True, b"")
        if cp.offline:
            return build_answer(owner, "", True, b"")
        payload = cp.poll()
        return build_answer(owner, "", False, payload)

    def run(self):
        for t in (self.reader, self.sender, self.scheduler):
            threading.Thread(target=t, daemon=True).start()


def main():
    ap = argparse.ArgumentParser(description=__doc__.split("\n")[0],
                                 formatter_class=argparse.RawDescriptionHelpFormatter)
    ap.add_argument("--link", help="symbolic link to the pty slave (point SerialServer:linux at it)")
    ap.add_argument("--control", type=int, metavar="PORT", help="control socket on 127.0.0.1:PORT")
    ap.add_argument("--send", type=int, metavar="PORT", help="client mode: send the COMMANDS to a running stand-in")
    ap.add_argument("--exec", action="append", default=[], metavar="CMD", help="operator command run at start (repeatable)")
    ap.add_argument("--stm-version", default="1.00", help="VER[...] in the identification (default 1.00)")
    ap.add_argument("--clock", metavar="yyyyMMddHHmmss", help="board clock at start (TS[...]); default: now")
    ap.add_argument("--connectors", type=int, default=1, help="connectors of each new charge point (default 1)")
    ap.add_argument("--fw", default="2.15", help="charge point firmware major.minor (default 2.15)")
    ap.add_argument("--fw-ext", default="", help="extended firmware text after '#' in BootNotification")
    ap.add_argument("--default-current", type=float, default=16.0, help="A drawn while charging without a profile")
    ap.add_argument("--voltage", type=float, default=230.0)
    ap.add_argument("--phases", type=int, default=1, help="phases for power = V x I x phases (default 1)")
    ap.add_argument("--current-ma", action="store_true", help="MeterValues current in mA (CPTunning.MeterValueLowLevelUseMA)")
    ap.add_argument("--cp-file-version", default="1.0", help="answer to the Linux updater's FILE_VERSION_REQ")
    ap.add_argument("--upd-dir", help="write files received by the Linux updater here")
    ap.add_argument("--ack-timeout", type=float, default=2.0, help="s to wait for the program's ACK (default 2)")
    ap.add_argument("--retries", type=int, default=1, help="resends without ACK before a card is dropped (default 1)")
    ap.add_argument("--max-missed", type=int, default=3, help="dropped cards in a row before polling pauses")
    ap.add_argument("--drop-acks", type=int, default=0, help="withhold the ACK of the first N queued cards (seq > 0) received")
    ap.add_argument("--cpu-load", type=int, help="append this CPU load byte to each ACK (>90 makes the program wait 3 s)")
    ap.add_argument("--log", help="also append the log to this file")
    ap.add_argument("-q", "--quiet", action="store_true", help="leave ACKs and plain poll answers out of the log")
    ap.add_argument("commands", nargs="*", help="with --send: commands to send")
    args = ap.parse_args()
    if args.send:
        sys.exit(send_control(args.send, args.commands))
    log = Log(args.quiet, args.log)
    board = Board(args, log)
    op = Operator(board, log)
    for cmd in args.exec:
        log.info(f"{cmd}: {op.run(cmd)}")
    if args.control:
        serve_control(args.control, op, log)
    board.run()
    log.info(f"board on {board.path}, 115200 baud; type help for commands")
    threading.Thread(target=read_stdin, args=(op, log, board.stop), daemon=True).start()
    signal.signal(signal.SIGTERM, lambda *_: board.stop.set())
    try:
        while not board.stop.wait(0.5):
            pass
    except KeyboardInterrupt:
        pass
    finally:
        if args.link and os.path.islink(args.link) and os.readlink(args.link) == board.path:
            os.unlink(args.link)


if __name__ == "__main__":
    main()
