#!/usr/bin/env python3
"""Stand-in for the Modbus TCP building meter of a master installation (SPLMaster, issue "Master and
slave installations").  The master connects to EnergyAnalyzers.IpAddress (its CUSTOM meter row) on
port 502 and reads, with function 04 (read input registers), 2 registers at MasterSlave:ModbusWord,
transaction 1, unit 1.  It reads Value = reg0 + reg1 * 65536 (low word first, each word big-endian)
as kW and turns it into building amps: Value*1000/230, or Value*1000/(sqrt(3)*400) for TRIPHASIC.

This stand-in listens on --host (a 127.x address, default 127.0.0.1) and --port (default 502) and
answers function 04 for any unit with the registers built from the power its operator gives: the
2-register value sits at --word (default: at whatever address is asked for), every other register
reads 0.  Other functions get exception 01.  Operator commands (stdin, or --control PORT on
127.0.0.1): power <kW>[kW|W], raw <int>, offline, online, exception <code>|off, status, help.
Python 3 standard library only.
"""
import argparse
import os
import signal
import socketserver
import struct
import sys
import threading

sys.path.insert(0, os.path.dirname(os.path.abspath(__file__)))
import stm_board as sb  # noqa: E402


class Meter:
    def __init__(self, args, log):
        self.args, self.log = args, log
        self.lock = threading.RLock()
        self.value = 0                  # register value: kW as the master reads it
        self.offline = False
        self.exception = None
        self.set_power(args.power)

    def set_power(self, text):
        text = str(text).strip()
        if text.lower().endswith("kw"):
            kw = float(text[:-2])
        elif text.lower().endswith("w"):
            kw = float(text[:-1]) / 1000.0
        else:
            kw = float(text)
        self.value = round(kw)

    def registers(self, start, qty):
        word = self.args.word if self.args.word is not None else start
        v = self.value & 0xFFFFFFFF
        regs = {word: v & 0xFFFF, word + 1: v >> 16}
        return [regs.get(a, 0) for a in range(start, start + qty)]

    def status(self):
        amps1 = round(self.value * 1000 / 230.0)
        amps3 = round(self.value * 1000 / (3 ** 0.5 * 400.0))
        where = f"word {self.args.word}" if self.args.word is not None else "any address asked for"
        state = "OFFLINE" if self.offline else (f"exception {self.exception}" if self.exception else "answering")
        return (f"value {self.value} kW at {where} (the master reads {amps1} A single phase, {amps3} A TRIPHASIC); "
                f"{state} on {self.args.host}:{self.args.port}")

    def command(self, line):
        a = line.split()
        if not a:
            return ""
        cmd = a[0].lower()
        try:
            with self.lock:
                if cmd == "power":
                    self.set_power(a[1])
                elif cmd == "raw":
                    self.value = int(a[1], 0)
                elif cmd in ("offline", "online"):
                    self.offline = cmd == "offline"
                elif cmd == "exception":
                    self.exception = None if a[1] == "off" else int(a[1])
                elif cmd == "help":
                    return ("  power <kW>[kW|W]    building power (register value = kW, rounded)\n"
                            "  raw <int>           register value as is (negative = two's complement)\n"
                            "  offline | online    stop / resume answering (the master times out after 2 s)\n"
                            "  exception <code>|off  answer with this Modbus exception\n"
                            "  status")
                elif cmd != "status":
                    return f"error: unknown command {cmd} (try help)"
                return "ok: " + self.status()
        except (ValueError, IndexError) as e:
            return f"error: {e}"

    def run(self, line):
        return self.command(line)


def make_handler(meter, log):
    class Handler(socketserver.BaseRequestHandler):
        def handle(self):
            peer = "%s:%d" % self.client_address
            log.info(f"{peer} connected")
            buf = b""
            while True:
                try:
                    data = self.request.recv(4096)
                except OSError:
                    data = b""
                if not data:
                    log.info(f"{peer} closed")
                    return
                buf += data
                while len(buf) >= 7:
                    tid, pid, length, unit = struct.unpack(">HHHB", buf[:7])
                    if len(buf) < 6 + length:
                        break
                    pdu, buf = buf[7:6 + length], buf[6 + length:]
                    self.answer(tid, pid, unit, pdu)

        def answer(self, tid, pid, unit, pdu):
            fc = pdu[0] if pdu else 0
            with meter.lock:
                if fc == 4 and len(pdu) >= 5:
                    start, qty = struct.unpack(">HH", pdu[1:5])
                    text = f"RX FC04 tid={tid} unit={unit} start={start} qty={qty}"
                    if meter.offline:
                        log.line(text + " (offline: no answer)")
                        return
                    if meter.exception:
                        body = bytes([0x84, meter.exception])
                    elif not 1 <= qty <= 125:
                        body = bytes([0x84, 3])
                    else:
                        regs = meter.registers(start, qty)
                        body = bytes([4, 2 * qty]) + b"".join(struct.pack(">H", r) for r in regs)
                else:
                    text = f"RX FC{fc:02d} tid={tid} unit={unit} [{pdu[1:].hex(' ')}]"
                    if meter.offline:
                        log.line(text + " (offline: no answer)")
                        return
                    body = bytes([fc | 0x80, 1])
                log.line(text)
                reply = struct.pack(">HHHB", tid, pid, len(body) + 1, unit) + body
                if body[0] & 0x80:
                    log.line(f"TX exception {body[1]} tid={tid}")
                else:
                    log.line(f"TX FC04 tid={tid} regs={' '.join(f'{r:04x}' for r in regs)} -> value {meter.value} kW")
            try:
                self.request.sendall(reply)
            except OSError:
                pass
    return Handler


def main():
    ap = argparse.ArgumentParser(description=__doc__.split("\n")[0],
                                 formatter_class=argparse.RawDescriptionHelpFormatter)
    ap.add_argument("--host", default="127.0.0.1", help="listen address, 127.x only (the master's meter IpAddress)")
    ap.add_argument("--port", type=int, default=502, help="listen port (default 502, fixed in SPLMaster)")
    ap.add_argument("--word", type=int, help="register address of the value (MasterSlave:ModbusWord)")
    ap.add_argument("--power", default="0", help="building power at start, kW (or with a W/kW suffix)")
    ap.add_argument("--control", type=int, metavar="PORT", help="control socket on 127.0.0.1:PORT")
    ap.add_argument("--send", type=int, metavar="PORT", help="client mode: send the COMMANDS to a running stand-in")
    ap.add_argument("--log", help="also append the log to this file")
    ap.add_argument("commands", nargs="*", help="with --send: commands to send")
    args = ap.parse_args()
    if args.send:
        sys.exit(sb.send_control(args.send, args.commands))
    sb.check_loopback(args.host)
    log = sb.Log(False, args.log)
    meter = Meter(args, log)
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    srv = socketserver.ThreadingTCPServer((args.host, args.port), make_handler(meter, log))
    srv.daemon_threads = True
    threading.Thread(target=srv.serve_forever, daemon=True).start()
    if args.control:
        sb.serve_control(args.control, meter, log)
    log.info(meter.status())
    stop = threading.Event()
    threading.Thread(target=sb.read_stdin, args=(meter, log, stop), daemon=True).start()
    signal.signal(signal.SIGTERM, lambda *_: stop.set())
    try:
        while not stop.wait(0.5):
            pass
    except KeyboardInterrupt:
        pass
    srv.shutdown()


if __name__ == "__main__":
    main()
