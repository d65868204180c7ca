#!/usr/bin/env python3
"""STAND-IN for PayPal (a billing service) on 127.0.0.1, for the example shop and its tests.

It answers what ResponderControl asks of PayPalUrl + "/cgi-bin/webscr": a POST of the payment
notification with cmd=_notify-validate. The answer is INVALID (unpaid) unless a test's own call
to POST /stand-in/answer (body: the answer, e.g. VERIFIED; ?status=N for another HTTP status) has
set it; that setting serves the next verification only. GET /stand-in/last gives the last
verification request's body, so a test can see what the responder sent. Nothing else is served.
Usage: paypal.py PORT
"""
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

state = {"answer": None, "status": 200, "last": ""}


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
            state["last"] = body
            answer, status = state["answer"], state["status"]
            state.update(answer=None, status=200)
            if parse_qs(body).get("cmd") != ["_notify-validate"] or answer is None:
                answer = "INVALID"
            self.reply(status, answer)
        elif url.path == "/stand-in/answer":
            state["answer"] = body.strip()
            state["status"] = int(parse_qs(url.query).get("status", ["200"])[0])
            self.reply(200, "next answer: %s %s" % (state["status"], state["answer"]))
        else:
            self.reply(404, "not found")

    def do_GET(self):
        if urlsplit(self.path).path == "/stand-in/last":
            self.reply(200, state["last"])
        else:
            self.reply(404, "not found")


ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), PayPal).serve_forever()
