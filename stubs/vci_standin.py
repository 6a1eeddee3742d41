#!/usr/bin/env python3
"""Stand-in for the VCI adapter and the field device behind it (no serial device exists on this machine).

Not the real hardware: it opens a pseudo-terminal, keeps both ends open, links the slave's name to LINK and
answers VPWComm's frames as ../shared/DESIGN.md describes, printing each frame it gets (<-) and sends (->).
Usage: python3 stubs/vci_standin.py LINK [ADDRESS [IDENT]]   (defaults 5 and 805A)
"""
import os
import sys
import tty

LINK = sys.argv[1]
address = int(sys.argv[2]) if len(sys.argv) > 2 else 5
IDENT = bytes.fromhex(sys.argv[3] if len(sys.argv) > 3 else "805A")
VCI = 0xCC
SAP = 0x22
SHORT_ACK = bytes([0xE5, 0x00, 0x16])

params = {}      # (slot, index) -> bytes written
queue = []       # answers waiting for the next poll
link_open = False


def show(direction, frame):
    print(direction, " ".join("%02X" % b for b in frame), flush=True)


def sd2(da, sa, fc, du):
    body = bytes([da, sa, fc]) + bytes(du)
    return bytes([0x68, len(body), len(body), 0x68]) + body + bytes([sum(body) % 256, 0x16])


def send(fd, frame):
    show("->", frame)
    os.write(fd, frame)


def answer_vci(master, du):
    """The VCI's own services: DU = 3E 3E service [master]."""
    global link_open
    service = du[2]
    if service == 0x01:
        return sd2(master, VCI, 0x08, [0x3E, 0x3E, 0x01, du[3], 0x00, 0x00])
    if service == 0x02:
        return sd2(master, VCI, 0x5D, [0x3E, 0x3E, 0x13] + [0x00] * 18)
    if service == 0x03:
        return sd2(0xAA, 0xAA, 0x08, [])
    if service == 0x04:
        link_open = False
        queue.clear()
    return None


def answer_device(master, du):
    """The device's services: DU = DSAP SSAP service ..."""
    global address, link_open
    if du[0] == 0x37:
        if bytes(du[3:5]) == IDENT:
            address = du[2]
            return SHORT_ACK
        return None
    if du[0] == 0x31 and du[2:3] == b"\x57":
        link_open = True
        queue.clear()
        queue.append([0x32, 0x31, 0x56, SAP])
        queue.append([0x32, SAP, 0x57])
        return SHORT_ACK
    if len(du) == 2:
        if queue:
            return sd2(master | 0x80, address | 0x80, 0x08, queue.pop(0))
        return SHORT_ACK
    if not link_open:
        body = bytes([master, address, 0x03])
        return bytes([0x10]) + body + bytes([sum(body) % 256, 0x16])
    service = du[2]
    if service == 0x48:
        queue.append([0x32, SAP, 0x48])
    elif service == 0x5E:
        slot, index = du[3], du[4]
        if (slot, index) in params:
            data = params[(slot, index)]
            queue.append([0x32, SAP, 0x5E, slot, index, len(data)] + list(data))
        else:
            queue.append([0x32, SAP, 0xDE, 0x80, 0xB0, 0x00])
    elif service == 0x5F:
        slot, index, length = du[3], du[4], du[5]
        if slot == 0:
            queue.append([0x32, SAP, 0xDF, 0x80, 0xB6, 0x00])
        else:
            params[(slot, index)] = bytes(du[6:6 + length])
            queue.append([0x32, SAP, 0x5F, slot, index, length])
    elif service == 0x58:
        link_open = False
        queue.clear()
    return SHORT_ACK


def frames(buffer):
    """Takes whole SD2 frames off the front of buffer; bytes that start no frame are dropped."""
    while buffer:
        if buffer[0] != 0x68:
            del buffer[0]
            continue
        if len(buffer) < 4 or len(buffer) < buffer[1] + 6:
            return
        length = buffer[1]
        frame = bytes(buffer[:length + 6])
        if frame[2] != length or frame[3] != 0x68:
            del buffer[0]
            continue
        del buffer[:length + 6]
        yield frame


def main():
    master_fd, slave_fd = os.openpty()
    tty.setraw(slave_fd)
    if os.path.lexists(LINK):
        os.remove(LINK)
    os.symlink(os.ttyname(slave_fd), LINK)
    print("stand-in on", LINK, "device address", address, "ident", IDENT.hex().upper(), flush=True)
    buffer = bytearray()
    while True:
        buffer += os.read(master_fd, 1024)
        for frame in frames(buffer):
            show("<-", frame)
            body = frame[4:-2]
            if sum(body) % 256 != frame[-2] or frame[-1] != 0x16:
                continue
            da, master, du = body[0], body[1] & 0x7F, body[3:]
            if da == VCI:
                reply = answer_vci(master, du)
            elif da == address | 0x80:
                reply = answer_device(master, du)
            else:
                reply = None
            if reply:
                send(master_fd, reply)


if __name__ == "__main__":
    main()
