#!/usr/bin/env python3
"""Stand-in for the card encoder on the driver station's serial port (a device; not rebuilt).

Makes a pseudo-terminal and links its device at LINK (016 opens "COM<n>" in its working directory, so
LINK is e.g. <working dir>/COM5; start the driver with LD_PRELOAD=/usr/local/lib/libptyline.so so that
Mono's SerialPort opens it). Every line from 016's IntegraEncoder ("CARD site=.. BadgeID=.. ...") is
printed as "<< line" and answered "OK" once the card is "written".
usage: encoder.py LINK
"""
import os, pty, sys, tty

link = sys.argv[1]
master, slave = pty.openpty()
tty.setraw(slave)
if os.path.lexists(link):
    os.remove(link)
os.symlink(os.ttyname(slave), link)
print("encoder on " + link, flush=True)
buf = b""
while True:
    buf += os.read(master, 1024)
    while b"\n" in buf:
        line, buf = buf.split(b"\n", 1)
        print("<< " + line.decode("ascii", "replace").strip(), flush=True)
        os.write(master, b"OK\n")
