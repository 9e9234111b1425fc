#!/usr/bin/env python3
"""Stand-in for the PRIME robot controller on its serial link.

Opens a pseudo-terminal, links its slave end to LINK (e.g. /dev/ttyUSB0) and answers records
as the unit does, in its firmware or in its bootloader. On the bootloader's start command
(&H7F) it writes its flash image to IMAGE and goes back to its firmware. Each record it
accepts is printed as the hex of its raw bytes.
"""
import argparse, os, pty, sys, tty

FLASH_SIZE = 0x20000


def frame(rec_type, addr, data=b""):
    """A record: raw 42, then length, type, address low first, data and check, escaped."""
    body = bytes([len(data), rec_type, addr & 0xFF, addr >> 8]) + bytes(data)
    body += bytes([(77 - sum(body)) & 0xFF])
    out = bytearray([42])
    for b in body:
        out += bytes([27, b + 64]) if b in (42, 27) else bytes([b])
    return bytes(out)


def records(master):
    """Yields (raw bytes, type, address, data) for each record whose check is right."""
    raw, body, escape = b"", None, False
    while True:
        for b in os.read(master, 4096):
            if b == 42:
                raw, body, escape = bytes([b]), bytearray(), False
                continue
            if body is None:
                continue
            raw += bytes([b])
            if escape:
                body.append((b - 64) & 0xFF)
                escape = False
            elif b == 27:
                escape = True
                continue
            else:
                body.append(b)
            if len(body) == body[0] + 5:
                if sum(body) & 0xFF == 77:
                    yield raw, body[1], body[2] | body[3] << 8, bytes(body[4:-1])
                body = None


def main():
    p = argparse.ArgumentParser(description=__doc__)
    p.add_argument("link", help="path to link to the serial port, e.g. /dev/ttyUSB0")
    p.add_argument("image", help="file that the flash image is written to")
    p.add_argument("--firmware", default="2105", help="firmware version in hex; none: start in the bootloader")
    p.add_argument("--bootloader", default="2201", help="bootloader version in hex")
    p.add_argument("--boot-address", default="1F000", help="bootloader's start address in hex")
    args = p.parse_args()
    firmware = None if args.firmware == "none" else int(args.firmware, 16)
    bootloader = int(args.bootloader, 16)
    boot_address = int(args.boot_address, 16)
    in_bootloader = firmware is None
    flash = bytearray(b"\xff" * FLASH_SIZE)

    master, slave = pty.openpty()
    tty.setraw(slave)  # the slave stays open, so the master never reads EIO between opens
    if os.path.lexists(args.link):
        os.remove(args.link)
    os.symlink(os.ttyname(slave), args.link)
    print("PRIME on", args.link, flush=True)

    for raw, rec_type, addr, data in records(master):
        print(raw.hex(), flush=True)
        answer = None
        if not in_bootloader:
            if rec_type == 1:
                answer = frame(1, firmware or 0)
            elif rec_type == 2:
                in_bootloader = True
        elif rec_type == 0x00:
            answer = frame(0x81, bootloader, boot_address.to_bytes(3, "little"))
        elif rec_type == 0x10:
            if data == b"PRIM":
                flash[:boot_address] = b"\xff" * boot_address
                answer = frame(0x91, 0)
            else:
                answer = frame(0x92, 0)
        elif rec_type == 0x20:
            start = int.from_bytes(data[4:7], "little")
            if data[:4] == b"PRIM" and len(data) == 71 and start < boot_address:
                flash[start:start + 64] = data[7:]
                answer = frame(0xA1, 0)
            else:
                answer = frame(0xA2, 0)
        elif rec_type == 0x7F:
            with open(args.image, "wb") as f:
                f.write(flash)
            in_bootloader = False
        if answer:
            os.write(master, answer)


if __name__ == "__main__":
    sys.exit(main())
