#!/usr/bin/env python3
"""STAND-IN for the maker's meeting web service (depoServiceAPI), which can't be had here.

Answers the SOAP call smgrConnectInfo(dskey) as daldavo's proxy sends it, from a small data file
with one meeting a line, `KEY MEETING_ID APPLICATION` (KEY is the key of the meeting's host),
pointing every meeting at the meeting server stand-in given by --media. An unknown key gets an
empty answer (no dsKey).

    python3 meeting_service.py --port 8088 --meetings meetings.txt --media 127.0.0.1:1935
"""
import argparse, re
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

ENVELOPE = ('<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">'
            '<soap:Body><smgrConnectInfoResponse xmlns="http://tempuri.org/"><smgrConnectInfoResult>%s'
            '</smgrConnectInfoResult></smgrConnectInfoResponse></soap:Body></soap:Envelope>')


def load_meetings(path):
    meetings = {}
    with open(path) as f:
        for line in f:
            parts = line.split()
            if len(parts) == 3 and not line.startswith("#"):
                meetings[parts[0]] = (parts[1], parts[2])
    return meetings


class Service(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8")
        found = re.search(r"<dskey>([^<]*)</dskey>", body)
        key = found.group(1) if found else ""
        meeting = load_meetings(OPTIONS.meetings).get(key)
        fields = ""
        if meeting:
            host, port = OPTIONS.media.rsplit(":", 1)
            values = [("dsKey", key), ("Meet_ID", meeting[0]), ("Meet_MSDomain", host),
                      ("Meet_MSApplication", meeting[1]), ("Meet_MSDefaultPort", port),
                      ("Meet_MSDefaultProtocol", "rtmp")]
            fields = "".join("<%s>%s</%s>" % (k, escape(v), k) for k, v in values)
        reply = (ENVELOPE % fields).encode("utf-8")
        self.send_response(200)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(reply)))
        self.end_headers()
        self.wfile.write(reply)

    def log_message(self, *args):
        pass


if __name__ == "__main__":
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=8088)
    parser.add_argument("--meetings", required=True)
    parser.add_argument("--media", default="127.0.0.1:1935", help="the meeting server stand-in, HOST:PORT")
    OPTIONS = parser.parse_args()
    server = ThreadingHTTPServer((OPTIONS.host, OPTIONS.port), Service)
    print("meeting service on %s:%d" % (OPTIONS.host, OPTIONS.port), flush=True)
    server.serve_forever()
