#!/usr/bin/env python3
"""Stand-in for an xAP hub plus a scriptable xAP peer (UDP, port 3639).

Receives xAP datagrams, prints/logs them, registers clients from their
heartbeats (port=N -> 127.0.0.1:N) and forwards every datagram to all
registered clients.  Can also send messages (--send, or blocks on stdin).
Test use only.
"""
import argparse, os, queue, signal, socket, sys, threading, time

clients = set()                 # registered (host, port) pairs
cond = threading.Condition()    # guards `clients`, notified on registration
out_lock = threading.Lock()
LOGFILE = None


def emit(text):
    """Print text (newline-terminated) to stdout and append it to the log."""
    if not text.endswith("\n"):
        text += "\n"
    with out_lock:
        sys.stdout.write(text)
        sys.stdout.flush()
        if LOGFILE:
            with open(LOGFILE, "a") as f:
                f.write(text)


def header(text):
    """(first line, {key: value}) of the header block, keys lower-cased."""
    lines = [l.strip() for l in text.replace("\r", "").split("\n")]
    first = next((l for l in lines if l), "")
    fields = {}
    for l in lines[lines.index(first) + 1:] if first else []:
        if l == "}":
            break
        if "=" in l:
            k, v = l.split("=", 1)
            fields[k.strip().lower()] = v.strip()
    return first.lower(), fields


def receiver(sock):
    while True:
        try:
            data, addr = sock.recvfrom(65535)
        except ConnectionError:     # stray ICMP error from an earlier send
            continue
        except OSError:
            return
        text = data.decode("utf-8", "replace")
        emit(text + ("" if text.endswith("\n") else "\n") + "----")
        first, fields = header(text)
        if first == "xap-hbeat" and fields.get("port", "").isdigit():
            client = ("127.0.0.1", int(fields["port"]))
            with cond:
                new = client not in clients
                clients.add(client)
            if new:
                emit("xaphub: client %s:%d" % client)
        with cond:
            targets = list(clients)
        for c in targets:
            try:
                sock.sendto(data, c)
            except OSError as e:
                emit("xaphub: forward to %s:%d failed: %s" % (c + (e,)))
        with cond:
            cond.notify_all()       # wake the sender only after forwarding


def sender(sock, outq):
    """Send queued (text, deadline) messages once a client is known or the deadline passes."""
    while True:
        text, deadline = outq.get()
        with cond:
            cond.wait_for(lambda: clients, timeout=max(0, deadline - time.time()))
            targets = list(clients)
        cls = header(text)[1].get("class", "?")
        if not targets:
            emit("xaphub: no clients, dropped %s" % cls)
            continue
        for c in targets:
            try:
                sock.sendto(text.encode("utf-8"), c)
            except OSError as e:
                emit("xaphub: send to %s:%d failed: %s" % (c + (e,)))
        emit("xaphub: sent %s" % cls)


def stdin_reader(outq, wait):
    """Blocks of lines separated by an empty line (or EOF) become messages."""
    block = []
    for line in sys.stdin or []:
        line = line.rstrip("\r\n")
        if line.strip():
            block.append(line)
        elif block:
            outq.put(("\n".join(block) + "\n", time.time() + wait))
            block = []
    if block:
        outq.put(("\n".join(block) + "\n", time.time() + wait))


def main():
    global LOGFILE
    ap = argparse.ArgumentParser(description="xAP hub / peer stand-in")
    ap.add_argument("--host", default="127.0.0.1")
    ap.add_argument("--port", type=int, default=3639)
    ap.add_argument("--log")
    ap.add_argument("--send", action="append", default=[],
                    help="message to send; the two characters \\n stand for a newline")
    ap.add_argument("--wait", type=float, default=10.0,
                    help="max seconds to wait for a client before sending")
    ap.add_argument("--exit-after", type=float)
    a = ap.parse_args()
    LOGFILE = a.log

    done = threading.Event()
    for sig in (signal.SIGTERM, signal.SIGINT):
        signal.signal(sig, lambda *_: done.set())

    sock = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
    sock.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    sock.bind((a.host, a.port))
    emit("xaphub: listening on %s:%d" % (a.host, a.port))

    outq = queue.Queue()
    start = time.time()
    for t in a.send:
        t = t.replace("\\n", "\n")
        outq.put((t if t.endswith("\n") else t + "\n", start + a.wait))
    threading.Thread(target=receiver, args=(sock,), daemon=True).start()
    threading.Thread(target=sender, args=(sock, outq), daemon=True).start()
    threading.Thread(target=stdin_reader, args=(outq, a.wait), daemon=True).start()

    while not done.wait(0.2):
        if a.exit_after is not None and time.time() - start >= a.exit_after:
            break
    emit("xaphub: exiting")
    sys.stdout.flush()
    os._exit(0)     # daemon threads may be blocked in stdin/recvfrom


if __name__ == "__main__":
    main()
