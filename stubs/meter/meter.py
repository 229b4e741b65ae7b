#!/usr/bin/env python3
"""Stand-in for a multimeter on a serial line or on UDP (the DMM Tool's serial models; the
TelviZa 4075 also over LAN).

It sends the packets it is given, one per interval, in a loop (the meter's pace), and answers the
text commands the TelviZa 4075 sends (*IDN?, TIME?, TIME:SET, CONFIG?, CONF:, UNIT?, UNIT:,
IP?, IP:SET, MAC?, MAC:SET, MEM:/MMEM: logger commands, READ:) from its own state. With --on-read
(the 4075's way) packets only go out as READ: asks: READ:GOON for a stream, READ:? for one,
READ:NUMBER n for n.

Serial (the program opens /dev/ttyUSB9, which Mono's port list shows; the stand-in the other end):
  socat pty,raw,echo=0,link=/dev/ttyUSB9 pty,raw,echo=0,link=/tmp/meter &
  python3 stubs/meter/meter.py --serial /tmp/meter --hex 1B... [--hex ...] [--interval 0.5]
  LD_PRELOAD=$PWD/libptyserial.so mono "DMM Tool.exe" /DEVICE "TelviZa 4000" /COMPORT /dev/ttyUSB9 /CONNECT
  (libptyserial.so, from ptyserial.c beside this file, lets Mono open a pty as a serial port; the
  build puts it next to "DMM Tool.exe". /COMPORT may also name the pty itself, e.g. /dev/pts/N.)
4075 (text lines, CR LF added):
  python3 stubs/meter/meter.py --serial /tmp/meter --on-read --line "+1.345 V DC 00"
UDP (the program's connection string is UDP://HOST:PORT, e.g. /NETCONNECT UDP://127.0.0.2:1200; the
program binds the same port on every address and Mono shares it; replies go to the sender):
  python3 stubs/meter/meter.py --udp 127.0.0.2:1200 --on-read --line "+1.345 V DC 00"
A packet nothing decodes (for the unknown-data path) is given with --hex like any other.
-v logs commands and packets to stderr; --log-dir DIR writes
the 4075 logger's file (LOG<time>.TXT, for File > Open, device log) into DIR at MEM:STOP/MMEM:STOP; --conf
"Resistance OHM=+9.200 OHM" sends that line instead while the function is Resistance (CONF:RES).
"""
import argparse
import datetime
import os
import socket
import sys
import termios
import threading
import time
import tty


class Meter:
    def __init__(self, send, packets, interval, on_read, verbose):
        self.send = send
        self.packets = packets
        self.interval = interval
        self.verbose = verbose
        # READ: state: -1 streams, n > 0 sends n more packets, 0 holds.
        self.to_send = 0 if on_read else -1
        self.next = 0
        self.lock = threading.Lock()
        # The meter's own settings, changed by the SET commands and read back by the queries.
        self.ident = ["DMM STAND-IN", "TELVIZA 4075", "00000001", "1.00"]
        self.clock_offset = datetime.timedelta(0)
        self.config = "Voltage V DC"
        self.temp_unit = "CEL"
        self.ip = "127.0.0.2"
        self.mac = "00.11.22.33.44.55"
        # The logger's plan (samples, interval s), its start, and where its log file goes (--log-dir).
        self.log_plan = (100, 1)
        self.log_start = None
        self.log_dir = None
        # Packets sent instead of the others while the meter is set to a function (--conf).
        self.by_config = {}

    def log(self, text):
        if self.verbose:
            print("meter: " + text, file=sys.stderr, flush=True)

    def reply(self, text):
        self.log("-> " + text)
        self.send((text + "\r\n").encode("latin-1"))

    def command(self, line):
        self.log("<- " + line)
        configs = {"VOLT": "Voltage V DC", "VOLT:AC": "Voltage V AC", "MVOLT": "Voltage mV DC",
                   "MVOLT:AC": "Voltage mV AC", "CURR": "Current A DC", "CURR:AC": "Current A AC",
                   "RES": "Resistance OHM", "FREQ": "Frequence Hz", "CAP": "Capacitance pF",
                   "DIOD": "Diode V", "CONT": "Continue OHM", "MCUR": "Current mA DC",
                   "MCUR:AC": "Current mA AC", "UCUR": "Current uA DC", "UCUR:AC": "Current uA AC",
                   "TCK": "Thermocouple K type", "TCJ": "Thermocouple J type",
                   "TCR": "Thermocouple R type", "TCN": "Thermocouple N type",
                   "TCB": "Thermocouple B type", "TCS": "Thermocouple S type",
                   "TCT": "Thermocouple T type", "PT1H": "RTD Pt100", "PT5H": "RTD Pt500",
                   "PT1K": "RTD Pt1000", "CU50": "RTD Cu50", "NI1H": "RTD Ni120"}
        now = datetime.datetime.now() + self.clock_offset
        if line == "*IDN?":
            self.reply(",".join(self.ident))
        elif line == "TIME?":
            self.reply("TIME IS " + now.strftime("%Y-%m-%d %H:%M"))
        elif line.startswith("TIME:SET "):
            try:
                wanted = datetime.datetime.strptime(line[9:], "%Y-%m-%d-%H-%M")
                self.clock_offset = wanted - datetime.datetime.now()
                self.reply("TIME SET OK")
            except ValueError:
                self.reply("TIME SET ERROR")
        elif line == "CONFIG?":
            self.reply(self.config)
        elif line.startswith("CONF:"):
            self.config = configs.get(line[5:], self.config)
        elif line == "UNIT?":
            self.reply("TEMP UNIT=" + self.temp_unit)
        elif line in ("UNIT:C", "UNIT:F"):
            self.temp_unit = "CEL" if line == "UNIT:C" else "FER"
        elif line == "IP?":
            self.reply("IP:" + self.ip)
        elif line.startswith("IP:SET "):
            self.ip = line[7:]
        elif line == "MAC?":
            self.reply("MAC:" + self.mac)
        elif line.startswith("MAC:SET "):
            self.mac = line[8:]
        elif line.split(" ")[0] in ("MEM:INTERNAL", "MMEM:SD", "MMEM:USB"):
            target = line.split(" ")[0]
            self.log_plan = tuple(int(n) for n in line.split(" ")[1].split(","))
            self.reply({"MEM:INTERNAL": "INT Logger set OK", "MMEM:SD": "SD Logger set OK",
                        "MMEM:USB": "USBdisk Logger set OK"}[target])
        elif line in ("MEM:START", "MMEM:START"):
            self.log_start = now
            self.reply("Logger Start")
        elif line in ("MEM:STOP", "MMEM:STOP"):
            if self.log_dir and self.log_start:
                self.write_log(now)
            self.reply("Logger Stop")
        elif line.startswith("READ:"):
            arg = line[5:]
            with self.lock:
                if arg == "GOON":
                    self.to_send = -1
                elif arg == "?":
                    self.to_send = 1
                elif arg.startswith("NUMBER "):
                    self.to_send = int(arg[7:])

    def write_log(self, now):
        """The logger's file as the meter stores it: header, then one line per sample taken since
        START (the first packet's value, in the unit of the current function)."""
        samples, interval = self.log_plan
        count = min(samples, int((now - self.log_start).total_seconds()) // interval + 1)
        packets = self.by_config.get(self.config, self.packets)
        value = float(packets[0].split()[0]) if packets else 0.0
        function, unit = {"Resistance OHM": ("OHM", "OHM"), "Continue OHM": ("Continuity", "OHM"),
                          "Frequence Hz": ("Freq", "Hz"), "Diode V": ("Diode", "V")}.get(
            self.config, ("Volt " + self.config.split()[-1], "V"))
        if " mV " in self.config:
            function, value = "Volt MV", value / 1000
        elif self.config.startswith("Current"):
            function, unit = "Current", "A"
        elif self.config.startswith(("Thermocouple", "RTD")):
            function, unit = "Thermocouple", self.temp_unit
        lines = ["SN: 4075" + self.ident[2], "Main Function: " + function, "Interval: %05d" % interval,
                 "Time: " + self.log_start.strftime("%Y-%m-%d %H-%M-%S"), "Index      Value"]
        lines += ["%010d %s%s" % (i, value, unit) for i in range(1, count + 1)]
        path = os.path.join(self.log_dir, "LOG%s.TXT" % self.log_start.strftime("%H%M%S"))
        with open(path, "w") as f:
            f.write("\r\n".join(lines) + "\r\n")
        self.log("log file " + path)

    def received(self, data, pending):
        """Collects bytes into CR LF-ended command lines; returns what is left over."""
        pending += data
        while b"\r\n" in pending:
            line, pending = pending.split(b"\r\n", 1)
            if line:
                self.command(line.decode("latin-1").strip())
        return pending

    def pace(self):
        """Sends one packet per interval while READ: (or no --on-read) allows it."""
        while True:
            with self.lock:
                go = self.to_send != 0
                if self.to_send > 0:
                    self.to_send -= 1
            packets = self.by_config.get(self.config, self.packets)
            if go and packets:
                packet = packets[self.next % len(packets)]
                self.next += 1
                self.log("packet " + packet.hex())
                try:
                    self.send(packet)
                except OSError as ex:
                    self.log("send failed: %s" % ex)
            time.sleep(self.interval)


def packets_from(args):
    packets = [bytes.fromhex(h.replace(" ", "")) for h in args.hex or []]
    packets += [(t + "\r\n").encode("latin-1") for t in args.line or []]
    return packets


def start(args, send):
    """The meter with its packets and its --conf and --log-dir settings, sending at its pace."""
    meter = Meter(send, packets_from(args), args.interval, args.on_read, args.verbose)
    meter.log_dir = args.log_dir
    for item in args.conf:
        meter.by_config.setdefault(item.split("=", 1)[0], []).append((item.split("=", 1)[1] + "\r\n").encode("latin-1"))
    threading.Thread(target=meter.pace, daemon=True).start()
    return meter


def main():
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    where = parser.add_mutually_exclusive_group(required=True)
    where.add_argument("--serial", help="the meter's end of the pseudo-terminal pair")
    where.add_argument("--udp", help="HOST:PORT to listen on")
    parser.add_argument("--hex", action="append", help="a packet as hex bytes")
    parser.add_argument("--line", action="append", help="a packet as a text line (CR LF added)")
    parser.add_argument("--interval", type=float, default=0.5, help="seconds between packets")
    parser.add_argument("--on-read", action="store_true", help="send only as READ: asks")
    parser.add_argument("--conf", action="append", default=[],
                        help="FUNCTION=LINE: a text line sent while CONFIG? answers FUNCTION")
    parser.add_argument("--log-dir", help="folder (the meter's SD card) for the logger's file, written at STOP")
    parser.add_argument("-v", "--verbose", action="store_true")
    args = parser.parse_args()

    if args.serial:
        fd = os.open(args.serial, os.O_RDWR | os.O_NOCTTY)
        # At once, not after a flush: what the program sent before the stand-in started stays.
        tty.setraw(fd, termios.TCSANOW)
        meter = start(args, lambda b: os.write(fd, b))
        pending = b""
        while True:
            try:
                data = os.read(fd, 4096)
            except OSError:
                # The other end closed: wait for the program to open it again.
                time.sleep(0.2)
                continue
            if not data:
                time.sleep(0.05)
                continue
            pending = meter.received(data, pending)
    else:
        host, port = args.udp.rsplit(":", 1)
        sock = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
        sock.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
        sock.bind((host, int(port)))
        peer = [None]

        def send(b):
            if peer[0] is not None:
                sock.sendto(b, peer[0])

        meter = start(args, send)
        while True:
            data, peer[0] = sock.recvfrom(4096)
            meter.received(data, b"")


if __name__ == "__main__":
    try:
        main()
    except KeyboardInterrupt:
        pass
