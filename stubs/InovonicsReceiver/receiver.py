#!/usr/bin/env python3
"""Stand-in for the wireless temperature receiver on the driver's serial port (9600 8N1).

Makes a pseudo-terminal, links its device at LINK (the driver opens "COM<channel>" in its working
directory, so LINK is e.g. $IS2000_HOME/COM7), and every INTERVAL seconds writes one 0x72
temperature frame per transmitter: 0x72, length L, ..., id in bytes 3..5 (big-endian), type byte 13,
big-endian float(s) from byte 14, status byte, and the low 8 bits of the sum of all bytes before.
A transmitter given as ID:TEMP sends type 0x2A (one reading); ID:TEMP:AUX:low sends type 0x37
(two readings) with the low-battery bit 0x40 set in its status byte (25).
usage: receiver.py LINK [INTERVAL] [ID:TEMP[:AUX[:low]] ...]   default 40961:21.5 40962:85.25:1200:low
"""
import os, pty, struct, sys, time, tty


def frame(dev_id, temp, aux=None, low=False):
    if aux is None:
        body = bytearray(18)
        body[13] = 0x2A
        body[14:18] = struct.pack('>f', temp)
    else:
        body = bytearray(26)
        body[13] = 0x37
        body[14:18] = struct.pack('>f', temp)
        body[18:22] = struct.pack('>f', aux)
        body[25] = 0x40 if low else 0
    body[0], body[1] = 0x72, len(body)
    body[3:6] = dev_id.to_bytes(3, 'big')
    return bytes(body) + bytes([sum(body) & 0xFF])


def parse(arg):
    p = arg.split(':')
    return int(p[0]), float(p[1]), (float(p[2]) if len(p) > 2 else None), (len(p) > 3 and p[3] == 'low')


if __name__ == '__main__':
    link = sys.argv[1]
    interval = float(sys.argv[2]) if len(sys.argv) > 2 else 5
    sensors = [parse(a) for a in (sys.argv[3:] or ['40961:21.5', '40962:85.25:1200:low'])]
    master, slave = pty.openpty()
    tty.setraw(slave)
    if os.path.lexists(link):
        os.remove(link)
    os.symlink(os.ttyname(slave), link)
    print('receiver on', os.ttyname(slave), '->', link, flush=True)
    while True:
        for s in sensors:
            os.write(master, frame(*s))
            print('sent', s, flush=True)
        time.sleep(interval)
