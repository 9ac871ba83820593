#!/usr/bin/env python3
"""Stand-in for a Temp08 1-Wire hub, a device reached through a TCP serial server.

Serves made-up sensor scans on a TCP port of 127.0.0.1 and answers the hub's
text commands (RLY/LED/DIS/VER/INP/TMP...).
"""
import argparse, random, re, select, signal, socket, sys, threading, time

# kind: (family code, scan label, DIS chip/status/kind fields)
KIND = {"Temp": ("10", "Temp", "DS18S20 OK"),
        "Humidity": ("26", "Humidity", "DS2438 OK H"),
        "WindDirn": ("20", "Wind Dirn", "DS2450 OK D"),
        "WindSpeed": ("1D", "Wind Speed", "DS2423 OK S"),
        "Rain": ("1D", "Rain", "DS2423 OK R"),
        "Barometer": ("26", "Barometer", "DS2438 OK B"),
        "Voltage": ("26", "Voltage", "DS2438 OK V"),
        "Switch": ("12", "Switch", "DS2405 OK"),
        "Input": ("29", "1WIO", "DS2408 OK I"),
        "Relay": ("29", "Relay", "DS2408 OK O"),
        "LED": ("29", "LED", "DS2408 OK L")}
POINTS = "N NNE NE ENE E ESE SE SSE S SSW SW WSW W WNW NW NNW".split()
OUTPUTS = {"Relay": 4, "LED": 8}
LOGFILE = None
log_lock = threading.Lock()


def log(msg):
    line = time.strftime("%Y-%m-%d %H:%M:%S ") + msg
    with log_lock:
        print(line, flush=True)
        if LOGFILE:
            with open(LOGFILE, "a") as f:
                f.write(line + "\n")


def onoff(bits):
    return ",".join("on" if b else "off" for b in bits)


class Sensor:
    def __init__(self, kind, serial, num):
        self.kind, self.serial, self.num = kind, serial, num
        self.temp, self.dirn, self.rain, self.switch = 70.0, 0, 12.0, False  # the hub ignores counts below 100 (1.00in)
        self.bits = [False] * OUTPUTS.get(kind, 4)

    def line(self):
        return "%s #%02d [%s] = %s" % (KIND[self.kind][1], self.num, self.serial, self.value())

    def value(self):
        k = self.kind
        if k == "Temp":
            return "%.1fF" % self.temp
        if k == "Humidity":
            return "%.1f%%" % random.uniform(30, 70)
        if k == "WindDirn":
            return POINTS[self.dirn]
        if k == "WindSpeed":
            s = random.randint(0, 30)
            return "%d MPH Gust = %d" % (s, random.randint(s, min(s + 10, 40)))
        if k == "Rain":
            return "%.2fin" % self.rain
        if k == "Barometer":
            return "%.2finHg" % random.uniform(29.5, 30.5)
        if k == "Voltage":
            return "%.2fV %.2fV" % (random.uniform(4.9, 5.05), random.uniform(0, 5))
        if k == "Switch":
            return "on" if self.switch else "off"
        return onoff(self.bits)

    def step(self):   # advance the simulated values once per scan
        if self.kind == "Temp":
            self.temp = min(80, max(60, self.temp + random.uniform(-0.5, 0.5)))
        elif self.kind == "WindDirn":
            self.dirn = (self.dirn + 1) % 16
        elif self.kind == "Rain" and random.random() < 0.4:
            self.rain += random.randint(1, 5) / 100.0
        elif self.kind == "Switch" and random.random() < 0.2:
            self.switch = not self.switch
            log("state: Switch %s -> %s" % (self.serial, "on" if self.switch else "off"))
        elif self.kind == "Input":
            self.bits = [random.random() < 0.5 for _ in self.bits]


class Device:
    def __init__(self, spec):
        counts, self.sensors, self.lock = {}, [], threading.Lock()
        for kind, serial in spec:
            counts[kind] = counts.get(kind, 0) + 1
            self.sensors.append(Sensor(kind, serial, counts[kind]))

    def of(self, kind):
        return [s for s in self.sensors if s.kind == kind]

    def scan_lines(self):
        with self.lock:
            for s in self.sensors:
                s.step()
            return ["Reading Sensors..."] + [s.line() for s in self.sensors]

    def set_output(self, kind, num, on):
        """num is 1-based across all modules of that kind; returns reply line."""
        n, mods = OUTPUTS[kind], self.of(kind)
        if not 1 <= num <= n * len(mods):
            return "?"
        with self.lock:
            mod = mods[(num - 1) // n]
            mod.bits[(num - 1) % n] = on
            log("state: %s %02d -> %s (%s)" % (kind, num, "on" if on else "off", onoff(mod.bits)))
            return mod.line()

    def dis_lines(self):
        return ["%02d %s %s" % (i + 1, s.serial, KIND[s.kind][2]) for i, s in enumerate(self.sensors)]


UPPER = str.maketrans("abcdefghijklmnopqrstuvwxyz", "ABCDEFGHIJKLMNOPQRSTUVWXYZ")
OUT_RE = re.compile(r"(RLY|LED)([0-9A-F]{2}) *(ON|OFF)")
OUT_PARTIAL = re.compile(r"(RLY|LED)([0-9A-F]{0,2}|[0-9A-F]{2} *(O|OF)?)$")


class Conn:
    """One client: `write` sends bytes; feed() gets received chunks."""
    def __init__(self, dev, name, write, interval):
        self.dev, self.name, self.write_raw, self.interval = dev, name, write, interval
        self.buf, self.since = "", 0.0
        self.block = threading.Lock()        # keeps multi-line blocks together
        self.stop, self.scan_now = threading.Event(), threading.Event()

    def send(self, lines):
        with self.block:
            for i, line in enumerate(lines):
                if i:
                    time.sleep(0.1)
                self.write_raw((line + "\r\n").encode())

    def scanner(self):
        try:
            while not self.stop.is_set():
                self.scan_now.wait(self.interval)
                if self.stop.is_set():
                    break
                self.scan_now.clear()
                self.send(self.dev.scan_lines())
        except OSError:
            self.stop.set()

    def feed(self, chunk):
        text = chunk.decode("latin-1")
        if not self.buf and len(text.strip()) == 1:      # lone char = watchdog
            log("%s: watchdog char %r" % (self.name, text.strip()))
            return
        if not self.buf:
            self.since = time.time()
        self.buf += text
        self.parse()

    def expire(self):
        if self.buf and time.time() - self.since > 5:
            log("%s: discarded incomplete %r" % (self.name, self.buf))
            self.buf = ""

    def parse(self):
        while True:
            self.buf = self.buf.lstrip(" \r\n\t")
            up = self.buf.translate(UPPER)
            if not up:
                return
            m = re.match(r"[A-Z]{1,3}", up)
            if not m:
                log("%s: junk %r ignored" % (self.name, self.buf[0]))
                self.buf = self.buf[1:]
                continue
            if len(m.group()) < 3:
                if m.end() < len(up):          # letters then a non-letter
                    log("%s: junk %r ignored" % (self.name, self.buf[:m.end()]))
                    self.buf = self.buf[m.end():]
                    continue
                return                          # wait for more
            cmd = m.group()
            if cmd in ("RLY", "LED"):
                mo = OUT_RE.match(up)
                if mo:
                    self.buf = self.buf[mo.end():]
                    log("%s: command %s" % (self.name, mo.group()))
                    kind = "Relay" if cmd == "RLY" else "LED"
                    self.send([self.dev.set_output(kind, int(mo.group(2), 16), mo.group(3) == "ON")])
                    continue
                if OUT_PARTIAL.match(up):
                    return                      # could still complete
                eol = re.search(r"[\r\n]", self.buf)
                bad, self.buf = (self.buf[:eol.start()], self.buf[eol.end():]) if eol else (self.buf, "")
                log("%s: bad command %r" % (self.name, bad))
                self.send(["?"])
                continue
            self.buf = self.buf[3:]
            log("%s: command %s" % (self.name, cmd))
            if cmd == "DIS":
                self.send(self.dev.dis_lines())
            elif cmd == "VER":
                self.send(["Temp08 V1.40"])
            elif cmd == "INP":
                self.send([s.line() for s in self.dev.of("Input")] or ["?"])
            elif cmd == "TMP":
                self.scan_now.set()
            else:
                self.send(["OK"])

    def serve(self, read):
        """read(timeout) -> bytes, b'' on close, None on timeout."""
        log("%s: connected" % self.name)
        threading.Thread(target=self.scanner, daemon=True).start()
        try:
            while not self.stop.is_set():
                data = read(0.5)
                if data == b"":
                    break
                if data:
                    self.feed(data)
                self.expire()
        except OSError:
            pass
        self.stop.set()
        self.scan_now.set()
        log("%s: disconnected" % self.name)


def tcp_server(dev, ls, interval):
    while True:
        s, addr = ls.accept()
        def read(t, s=s):
            return s.recv(4096) if select.select([s], [], [], t)[0] else None
        with s:
            Conn(dev, "tcp %s:%d" % addr, s.sendall, interval).serve(read)


def load_config(path):
    spec = []
    for line in open(path):
        parts = line.split()
        if not parts or parts[0].startswith("#"):
            continue
        kind, serial = parts[0], parts[1].upper()
        if kind not in KIND or not re.fullmatch(r"[0-9A-F]{16}", serial):
            sys.exit("bad config line: %r" % line)
        spec.append((kind, serial))
    return spec


def main():
    global LOGFILE
    ap = argparse.ArgumentParser(description="Temp08 1-Wire hub stand-in")
    ap.add_argument("--port", type=int, default=2000)
    ap.add_argument("--interval", type=float, default=5.0)
    ap.add_argument("--config")
    ap.add_argument("--log")
    a = ap.parse_args()
    LOGFILE = a.log
    spec = load_config(a.config) if a.config else \
        [(k, "%02X000000C0FFEE%s" % (i + 1, KIND[k][0])) for i, k in enumerate(KIND)]
    dev = Device(spec)
    done = threading.Event()
    for sig in (signal.SIGTERM, signal.SIGINT):
        signal.signal(sig, lambda *_: done.set())
    ls = socket.socket()
    ls.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    ls.bind(("127.0.0.1", a.port))
    ls.listen(1)
    log("listening on 127.0.0.1:%d, %d sensors" % (a.port, len(dev.sensors)))
    threading.Thread(target=tcp_server, args=(dev, ls, a.interval), daemon=True).start()
    while not done.wait(0.5):
        pass
    log("exiting")


if __name__ == "__main__":
    main()
