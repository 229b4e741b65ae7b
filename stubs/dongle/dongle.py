#!/usr/bin/env python3
"""Stand-in for a TI CC2540 USB dongle (HCI over a serial line) with one BLE meter behind it.

It answers the vendor-specific HCI commands the DMM Tool sends (GAP_DeviceInit,
GAP_DeviceDiscoveryRequest, GAP_EstablishLinkRequest, GATT_DiscAllChars, GATT_WriteCharValue,
GAP_TerminateLinkRequest) and, once the meter's notifications are switched on, sends the meter
packets it is given as ATT_HandleValueNotification events (20 bytes of value each), one packet
per interval, in a loop.

Start (the program opens /dev/ttyS90, the stand-in the other end of the pair):
  socat pty,raw,echo=0,link=/dev/ttyS90 pty,raw,echo=0,link=/tmp/dongle &
  python3 stubs/dongle/dongle.py /tmp/dongle --packet A0800200B6F39D3F...A1 [--packet ...] [--interval 1]
--no-meter: the scan finds nothing (the program's wait ends with a disconnect); -v logs the HCI
exchange to stderr.
"""
import argparse
import os
import struct
import sys
import termios
import threading
import time
import tty

METER_ADDR = bytes([0x11, 0x22, 0x33, 0x44, 0x55, 0x66])
CONN_HANDLE = 0x0000
NOTIFY_VALUE_HANDLE = 0x000C   # the meter's notifying characteristic; its CCCD is the next handle


class Dongle:
    def __init__(self, fd, packets, interval, verbose, no_meter=False):
        self.fd = fd
        self.no_meter = no_meter
        self.packets = packets
        self.interval = interval
        self.verbose = verbose
        self.linked = False
        self.notifying = False
        self.lock = threading.Lock()

    def log(self, text):
        if self.verbose:
            print(text, file=sys.stderr, flush=True)

    def event(self, opcode, status, params=b""):
        """Vendor-specific HCI event: 04 FF len, opcode (LE), status, parameters."""
        body = struct.pack("<HB", opcode, status) + bytes(params)
        packet = bytes([0x04, 0xFF, len(body)]) + body
        with self.lock:
            os.write(self.fd, packet)
        self.log("-> %04X %s" % (opcode, packet.hex()))

    def command_status(self, opcode, status=0):
        self.event(0x067F, status, struct.pack("<HB", opcode, 0))

    def handle(self, opcode, params):
        self.log("<- %04X %s" % (opcode, params.hex()))
        if opcode == 0xFE00:                       # GAP_DeviceInit
            self.command_status(opcode)
            self.event(0x0600, 0, bytes([0xAA, 0xBB, 0xCC, 0xDD, 0xEE, 0xFF]) + struct.pack("<HB", 27, 4)
                       + bytes(32))
        elif opcode == 0xFE04:                     # GAP_DeviceDiscoveryRequest
            self.command_status(opcode)
            if self.no_meter:                      # the scan ends without finding anything
                self.event(0x0601, 0, bytes([0]))
                return
            self.event(0x0601, 0, bytes([1, 0x00, 0x00]) + METER_ADDR)
        elif opcode == 0xFE09:                     # GAP_EstablishLinkRequest
            self.command_status(opcode)
            addr_type, addr = params[2], params[3:9]
            if addr != METER_ADDR:
                self.event(0x0605, 0x11, bytes([addr_type]) + addr + bytes(9))
                return
            self.linked = True
            self.event(0x0605, 0, bytes([addr_type]) + addr + struct.pack("<HHHHB", CONN_HANDLE, 80, 0, 2000, 0))
        elif opcode == 0xFDB2:                     # GATT_DiscAllChars
            self.command_status(opcode)
            entries = struct.pack("<HBHH", 0x0002, 0x02, 0x0003, 0x2A00) \
                + struct.pack("<HBHH", NOTIFY_VALUE_HANDLE - 1, 0x10, NOTIFY_VALUE_HANDLE, 0xFFF4)
            self.event(0x0509, 0, struct.pack("<HBB", CONN_HANDLE, len(entries) + 1, 7) + entries)
            self.event(0x0509, 0x1A, struct.pack("<HB", CONN_HANDLE, 0))   # procedure complete
        elif opcode == 0xFD92:                     # GATT_WriteCharValue
            self.command_status(opcode)
            handle = struct.unpack("<H", params[2:4])[0]
            value = params[4:]
            if handle == NOTIFY_VALUE_HANDLE + 1 and value[:1] == b"\x01" and self.linked and not self.notifying:
                self.notifying = True
                threading.Thread(target=self.notify_loop, daemon=True).start()
        elif opcode == 0xFE0A:                     # GAP_TerminateLinkRequest
            if not self.linked:
                self.command_status(opcode, 0x12)
                return
            self.command_status(opcode)
            self.linked = False
            self.notifying = False
            self.event(0x0606, 0, struct.pack("<HB", CONN_HANDLE, 0x16))
        else:
            self.command_status(opcode, 0x01)      # unknown command

    def notify_loop(self):
        i = 0
        while self.notifying and self.packets:
            packet = self.packets[i % len(self.packets)]
            for n in range(0, len(packet), 20):
                if not self.notifying:
                    return
                chunk = packet[n:n + 20]
                self.event(0x051B, 0, struct.pack("<HBH", CONN_HANDLE, len(chunk) + 2, NOTIFY_VALUE_HANDLE) + chunk)
            i += 1
            time.sleep(self.interval)

    def run(self):
        buf = b""
        while True:
            try:
                data = os.read(self.fd, 256)
            except OSError:
                time.sleep(0.2)       # the other end is closed; wait for the program to reopen it
                continue
            if not data:
                time.sleep(0.05)
                continue
            buf += data
            while True:
                start = buf.find(b"\x01")
                if start < 0:
                    buf = b""
                    break
                buf = buf[start:]
                if len(buf) < 4 or len(buf) < 4 + buf[3]:
                    break
                opcode = struct.unpack("<H", buf[1:3])[0]
                params = buf[4:4 + buf[3]]
                buf = buf[4 + buf[3]:]
                self.handle(opcode, params)


def main():
    parser = argparse.ArgumentParser(description=__doc__, formatter_class=argparse.RawDescriptionHelpFormatter)
    parser.add_argument("port", help="this stand-in's end of the pseudo-terminal pair")
    parser.add_argument("--packet", action="append", default=[], help="a meter packet in hex (repeatable)")
    parser.add_argument("--interval", type=float, default=1.0, help="seconds between packets")
    parser.add_argument("--no-meter", action="store_true", help="the scan finds no meter")
    parser.add_argument("-v", "--verbose", action="store_true", help="log the HCI exchange to stderr")
    args = parser.parse_args()
    packets = [bytes.fromhex(p) for p in args.packet]
    fd = os.open(args.port, os.O_RDWR | os.O_NOCTTY)
    if os.isatty(fd):
        # At once, not after a flush: what the program sent before the stand-in started stays.
        tty.setraw(fd, termios.TCSANOW)
    Dongle(fd, packets, args.interval, args.verbose, args.no_meter).run()


if __name__ == "__main__":
    main()
