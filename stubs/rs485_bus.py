#!/usr/bin/env python3
"""Stand-in for the devices on one RS485 bus, for the per-channel mode (config ChannelN:linux, issue
"Per-channel RS485 mode: BusChannel"), where the program polls the bus itself instead of the STM
board.  It opens a pseudo-terminal, prints the slave path (and links it to --link PATH) and answers
as the devices on that bus would:

* charge points (--cp ADDR): frames in the short (02) or long (01) form, addressed to ADDR; a poll
  (payload [10]) gets the station's next queued message or the idle [10 00]; an answer [11 ..] or a
  command [12 ..] from the program gets the station's reply at once.  Each reply uses the form and
  address of the request.  The payloads are the card payloads of the STM board stand-in.
* energy meters (--meter ADDR): Modbus RTU function 03 (read holding registers), registers laid out
  as CGE300 reads them (see stm_board.MeterSim), from the figures its operator gives.

Requests for other addresses are logged and left unanswered, as is every request to a device set
`offline`.  Operator commands (stdin, or --control PORT on 127.0.0.1) are those of stm_board.py with
the bus address as the device; type `help`.  Python 3 standard library only.
"""
import argparse
import os
import select
import signal
import struct
import sys
import threading
import time

sys.path.insert(0, os.path.dirname(os.path.abspath(__file__)))
import stm_board as sb  # noqa: E402


def crc16(data):
    """Modbus CRC (init FFFF, reflected poly A001), as ProtocolModbusRTU.CRC16; sent low byte first."""
    crc = 0xFFFF
    for b in data:
        crc ^= b
        for _ in range(8):
            crc = (crc >> 1) ^ 0xA001 if crc & 1 else crc >> 1
    return bytes([crc & 0xFF, crc >> 8])


def try_frame(buf):
    """('ok', (long, addr, payload, size)) | ('need', None) | ('bad', None) for a frame at buf[0]."""
    if buf[0] == 2:
        if len(buf) < 3:
            return "need", None
        long_form, addr, n, head = False, buf[1], buf[2], 3
    else:
        if len(buf) < 5:
            return "need", None
        long_form, addr, n, head = True, buf[1] << 8 | buf[2], buf[3] << 8 | buf[4], 5
    size = head + n + 2
    if len(buf) < size:
        return "need", None
    payload = bytes(buf[head:head + n])
    if buf[head + n] != sb.xor_sum(payload) or buf[head + n + 1] != 4:
        return "bad", None
    return "ok", (long_form, addr, payload, size)


class Bus:
    def __init__(self, args, log):
        self.args, self.log = args, log
        self.lock = threading.RLock()
        self.stop = threading.Event()
        self.master, self.slave, self.path = sb.open_pty(args.link, log)
        self.cps, self.meters = {}, {}
        for a in args.cp:
            self.get_cp(str(a), True)
        for a in args.meter:
            self.get_meter(str(a), True)
        self.buf = bytearray()
        self.last_byte = 0.0
        self.extra_commands = {}
        self.key_help = "bus address (with or without @)"

    # ---- devices (key = bus address) ----
    def get_cp(self, ref, create):
        k = int(ref.lstrip("@"))
        if k not in self.cps and create and k not in self.meters:
            a = self.args
            self.cps[k] = sb.ChargePointSim(k, self.log, a.connectors, a.fw, a.fw_ext, a.default_current,
                                            a.voltage, a.phases, a.current_ma)
        return self.cps.get(k)

    def get_meter(self, ref, create):
        k = int(ref.lstrip("@"))
        if k not in self.meters and create and k not in self.cps:
            self.meters[k] = sb.MeterSim(k, self.log)
        return self.meters.get(k)

    def devices(self):
        return [f"@{k}: " + (self.cps.get(k) or self.meters.get(k)).describe()
                for k in sorted(set(self.cps) | set(self.meters))]

    # ---- bus ----
    def write(self, data):
        try:
            os.write(self.master, data)
        except BlockingIOError:
            self.log.info("pty full (nobody reads the port): reply dropped")

    def reader(self):
        while not self.stop.is_set():
            r, _, _ = select.select([self.master], [], [], 0.1)
            now = time.monotonic()
            if r:
                try:
                    data = os.read(self.master, 65536)
                except OSError:
                    time.sleep(0.1)
                    continue
                self.buf += data
                self.last_byte = now
                with self.lock:
                    try:
                        self.parse()
                    except Exception as e:  # keep the bus answering
                        self.log.line(f"!! {type(e).__name__}: {e}")
                        self.buf.clear()
            elif self.buf and now - self.last_byte > 0.3:
                self.log.line(f"RX {len(self.buf)} bytes that form no request skipped [{sb.hexs(self.buf)}]")
                self.buf.clear()

    def parse(self):
        buf = self.buf
        skipped = bytearray()
        while buf:
            if len(buf) >= 8 and buf[1] == 3 and crc16(buf[:6]) == bytes(buf[6:8]):
                self.on_modbus(bytes(buf[:8]))
                del buf[:8]
                continue
            state = "bad"
            if buf[0] in (1, 2):
                state, frame = try_frame(buf)
                if state == "ok":
                    self.on_frame(*frame[:3])
                    del buf[:frame[3]]
                    continue
            if state == "need" or (len(buf) < 8 and (len(buf) < 2 or buf[1] == 3)):
                break                                   # wait for the rest
            skipped.append(buf.pop(0))
        if skipped:
            self.log.line(f"RX {len(skipped)} bytes outside requests skipped [{sb.hexs(skipped)}]")

    def on_modbus(self, req):
        addr, _fc, start, qty = struct.unpack(">BBHH", req[:6])
        m = self.meters.get(addr)
        note = "" if m and not m.offline else (" (offline: no answer)" if m else " (no meter here)")
        self.log.line(f"RX MODBUS addr={addr} fc=03 start={start} qty={qty}{note}", noisy=not note)
        if not m or m.offline:
            return
        if not 1 <= qty <= 125:
            reply = bytes([addr, 0x83, 3])
        else:
            data = m.register_bytes(start, qty)
            reply = bytes([addr, 3, len(data)]) + data
        reply += crc16(reply)
        self.write(reply)
        figures = sb.MeterSim.decode(reply[3:-2], m.wiring) if start == 0 else ""
        self.log.line(f"TX MODBUS addr={addr} fc=03 {len(reply) - 5} bytes {figures}")

    def on_frame(self, long_form, addr, payload):
        form = "long" if long_form else "short"
        cp = self.cps.get(addr)
        note = "" if cp and not cp.offline else (" (offline: no answer)" if cp else " (no charge point here)")
        idle = payload == bytes([10])
        self.log.line(f"RX FRAME {form} addr={addr} {sb.describe_cp(payload, False)}{note}", noisy=idle and not note)
        if not cp or cp.offline:
            return
        reply = cp.handle(payload)
        if reply is None:
            self.log.info(f"no reply to [{sb.hexs(payload)}]")
            return
        self.write(sb.encode_frame(reply, addr, long_form))
        self.log.line(f"TX FRAME {form} addr={addr} {sb.describe_cp(reply, True)}", noisy=reply == bytes([10, 0]))

    def ticker(self):
        while not self.stop.wait(0.05):
            with self.lock:
                for cp in self.cps.values():
                    cp.tick()

    def run(self):
        for t in (self.reader, self.ticker):
            threading.Thread(target=t, daemon=True).start()


def main():
    ap = argparse.ArgumentParser(description=__doc__.split("\n")[0],
                                 formatter_class=argparse.RawDescriptionHelpFormatter)
    ap.add_argument("--link", help="symbolic link to the pty slave (point ChannelN:linux at it)")
    ap.add_argument("--cp", type=int, action="append", default=[], metavar="ADDR", help="a charge point at ADDR (repeatable)")
    ap.add_argument("--meter", type=int, action="append", default=[], metavar="ADDR", help="a meter at Modbus address ADDR (repeatable)")
    ap.add_argument("--control", type=int, metavar="PORT", help="control socket on 127.0.0.1:PORT")
    ap.add_argument("--send", type=int, metavar="PORT", help="client mode: send the COMMANDS to a running stand-in")
    ap.add_argument("--exec", action="append", default=[], metavar="CMD", help="operator command run at start (repeatable)")
    ap.add_argument("--connectors", type=int, default=1, help="connectors of each charge point (default 1)")
    ap.add_argument("--fw", default="2.15", help="charge point firmware major.minor (default 2.15)")
    ap.add_argument("--fw-ext", default="", help="extended firmware text after '#' in BootNotification")
    ap.add_argument("--default-current", type=float, default=16.0, help="A drawn while charging without a profile")
    ap.add_argument("--voltage", type=float, default=230.0)
    ap.add_argument("--phases", type=int, default=1, help="phases for power = V x I x phases (default 1)")
    ap.add_argument("--current-ma", action="store_true", help="MeterValues current in mA (CPTunning.MeterValueLowLevelUseMA)")
    ap.add_argument("--log", help="also append the log to this file")
    ap.add_argument("-q", "--quiet", action="store_true", help="leave idle polls and meter requests out of the log")
    ap.add_argument("commands", nargs="*", help="with --send: commands to send")
    args = ap.parse_args()
    if args.send:
        sys.exit(sb.send_control(args.send, args.commands))
    log = sb.Log(args.quiet, args.log)
    bus = Bus(args, log)
    op = sb.Operator(bus, log)
    for cmd in args.exec:
        log.info(f"{cmd}: {op.run(cmd)}")
    if args.control:
        sb.serve_control(args.control, op, log)
    bus.run()
    log.info(f"bus on {bus.path}: " + ("; ".join(bus.devices()) or "no devices (add with --cp/--meter)"))
    threading.Thread(target=sb.read_stdin, args=(op, log, bus.stop), daemon=True).start()
    signal.signal(signal.SIGTERM, lambda *_: bus.stop.set())
    try:
        while not bus.stop.wait(0.5):
            pass
    except KeyboardInterrupt:
        pass
    finally:
        if args.link and os.path.islink(args.link) and os.readlink(args.link) == bus.path:
            os.unlink(args.link)


if __name__ == "__main__":
    main()
