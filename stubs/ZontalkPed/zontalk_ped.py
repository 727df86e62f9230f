#!/usr/bin/env python3
"""STAND-IN payment terminal (PED) for the Zontalk client's pass-thru mode (part 010 DownloadTerminal).

A device can't be had here: this plays a terminal on a pty (Mono's SerialPort needs ptyline.c
preloaded to open one). socat links a pty pair (the client's
end at LINK, e.g. /tmp/zontalk-ped, the profile's client COM port); without socat a plain pty is
linked there. The terminal answers the client's ISO ping (STX data ETX LRC, ACK 06), logs in to
the TMS through the client (a 2-byte-header frame with CRC-16 of polynomial 8005), asks for a full
download (VFI XDL F) and then a partial one (VFI XDL P), ACKs every frame relayed from the service
and stores the files received in FOLDER.

Start: python3 stubs/ZontalkPed/zontalk_ped.py LINK FOLDER [TERMINAL_ID]
"""
import os, select, shutil, signal, subprocess, sys, termios, time, tty, pty

STX, ETX, ACK = 2, 3, 6
ACK_FRAME = bytes([0, 1, ACK])


def crc16(data):
    crc = 0
    for b in data:
        crc ^= b << 8
        for _ in range(8):
            crc = ((crc << 1) ^ 0x8005) & 0xFFFF if crc & 0x8000 else (crc << 1) & 0xFFFF
    return crc


class Line:
    def __init__(self, fd):
        self.fd, self.buf = fd, b""

    def byte(self, timeout=120):
        while not self.buf:
            if not select.select([self.fd], [], [], timeout)[0]:
                raise TimeoutError("terminal stand-in: nothing from the client")
            self.buf += os.read(self.fd, 4096)
        b, self.buf = self.buf[0], self.buf[1:]
        return b

    def take(self, n):
        return bytes(self.byte() for _ in range(n))

    def write(self, data):
        os.write(self.fd, data)

    # ISO framing of the ping: STX data ETX LRC (XOR of data and ETX), answered by ACK.
    def read_iso(self):
        while self.byte() != STX:
            pass
        data = b""
        while (b := self.byte()) != ETX:
            data += bytes([b])
        lrc = self.byte()
        check = ETX
        for b in data:
            check ^= b
        self.write(bytes([ACK]) if lrc == check else bytes([0x15]))
        return data.decode("latin-1")

    def send_iso(self, text):
        data = text.encode("latin-1")
        lrc = ETX
        for b in data:
            lrc ^= b
        self.write(bytes([STX]) + data + bytes([ETX, lrc]))
        while self.byte() != ACK:
            pass

    # 2-byte-header frames: length, payload, CRC (an ACK frame is 00 01 06).
    def read_frame(self):
        length = int.from_bytes(self.take(2), "big")
        return self.take(length)

    def send_frame(self, text):
        payload = text.encode("latin-1")
        crc = crc16(payload)
        self.write((len(payload) + 2).to_bytes(2, "big") + payload + crc.to_bytes(2, "big"))


def receive_files(line, folder):
    """ACKs each relayed frame and stores open/write/close packets until session success."""
    out = None
    while True:
        frame = line.read_frame()
        if frame == bytes([ACK]):
            continue
        line.write(ACK_FRAME)
        kind, payload = chr(frame[0]), frame[:-2]
        if kind in "OA":
            name = os.path.basename(payload[40:].decode("latin-1").replace("\\", "/"))
            out = open(os.path.join(folder, name), "ab" if kind == "A" else "wb")
        elif kind == "W":
            out.seek(int.from_bytes(payload[3:7], "big"))
            out.write(payload[7:])
        elif kind == "C":
            out.close()
        elif kind in "SU":
            print("terminal stand-in: session", "success" if kind == "S" else "failed", flush=True)
            return kind == "S"


def session(line, folder, terminal_id):
    ping = line.read_iso()
    print("terminal stand-in: ping", ping, flush=True)
    line.send_iso("5.9,2,U,R,0,0,,,A,")
    # Log in to the TMS (a TMS enquiry), ACK the service's answer.
    enquiry = f"{terminal_id},00000001,APP,B,Z,826,1102,O3750,,SN0001,,,3,,,GBP,en_IE,1"
    line.send_frame(f"8.0,{len(enquiry)},=,Q,0,0,,,{enquiry}")
    line.read_frame()               # the service's ACK
    line.read_frame()               # the enquiry response
    line.write(ACK_FRAME)
    for kind in "FP":
        line.send_frame(f"VFI,O3750,XDL,{kind},APP,{terminal_id},VX820,512,0,00000001,,,")
        if not receive_files(line, folder):
            return


def main():
    if len(sys.argv) < 3:
        print(__doc__)
        return
    link, folder = sys.argv[1], sys.argv[2]
    terminal_id = sys.argv[3] if len(sys.argv) > 3 else "12345678"
    os.makedirs(folder, exist_ok=True)
    socat = None
    if shutil.which("socat"):
        own = link + "-terminal"
        socat = subprocess.Popen(["socat", f"pty,raw,echo=0,link={link}", f"pty,raw,echo=0,link={own}"])
        while not os.path.exists(own):
            time.sleep(0.1)
        fd = os.open(own, os.O_RDWR | os.O_NOCTTY)
    else:
        fd, other = pty.openpty()
        tty.setraw(fd)
        if os.path.lexists(link):
            os.remove(link)
        os.symlink(os.ttyname(other), link)
    tty.setraw(fd, termios.TCSANOW)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    print("terminal stand-in on", link, flush=True)
    try:
        line = Line(fd)
        while True:
            session(line, folder, terminal_id)
    except (TimeoutError, KeyboardInterrupt) as e:
        print(e)
    finally:
        if socat:
            socat.terminate()


if __name__ == "__main__":
    main()
