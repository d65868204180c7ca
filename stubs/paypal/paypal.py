#!/usr/bin/env python3
"""STAND-IN for PayPal (a billing service) on 127.0.0.1, for the example shop and its tests.

It answers what ResponderControl asks of PayPalUrl + "/cgi-bin/webscr": a POST of the payment
notification with cmd=_notify-validate. The answer is INVALID (unpaid) unless a test's own call
to POST /stand-in/answer?item_number=N (body: the answer, e.g. VERIFIED; &status=S for another
HTTP status) has set it for that notification's item_number (the order number); that setting
serves one verification only. GET /stand-in/last?item_number=N gives the last verification request
for that item_number, so a test can see what the responder sent. Nothing else is served.
Usage: paypal.py PORT
"""
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

state = {"answers": {}, "last": {}}


class PayPal(BaseHTTPRequestHandler):
    def reply(self, status, text):
        body = text.encode()
        self.send_response(status)
        self.send_header("Content-Type", "text/plain")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_POST(self):
        url = urlsplit(self.path)
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0)).decode()
        if url.path == "/cgi-bin/webscr":
            form = parse_qs(body)
            item = form.get("item_number", [""])[0]
            state["last"][item] = body
            answer, status = state["answers"].pop(item, ("INVALID", 200))
            self.reply(status, answer if form.get("cmd") == ["_notify-validate"] else "INVALID")
        elif url.path == "/stand-in/answer":
            query = parse_qs(url.query)
            answer = (body.strip(), int(query.get("status", ["200"])[0]))
            state["answers"][query["item_number"][0]] = answer
            self.reply(200, "next answer for %s: %s %s" % (query["item_number"][0], answer[1], answer[0]))
        else:
            self.reply(404, "not found")

    def do_GET(self):
        url = urlsplit(self.path)
        if url.path == "/stand-in/last":
            self.reply(200, state["last"].get(parse_qs(url.query).get("item_number", [""])[0], ""))
        else:
            self.reply(404, "not found")


ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), PayPal).serve_forever()
