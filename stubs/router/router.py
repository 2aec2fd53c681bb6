#!/usr/bin/env python3
"""STAND-IN for the meeting-room router that daldavo updates, which can't be had here.

An HTTP server over a folder holding user/localNetClient.swf and user/rtlicense.txt. GET serves
them; PUT user/localNetClient.swf replaces the file when the request's basic authorization is the
trimmed text of user/rtlicense.txt, and is refused (401) otherwise.

    python3 router.py --port 8080 --root /tmp/router
"""
import argparse, base64, functools, os
from http.server import SimpleHTTPRequestHandler, ThreadingHTTPServer


class Router(SimpleHTTPRequestHandler):
    def do_PUT(self):
        root = self.directory
        with open(os.path.join(root, "user", "rtlicense.txt")) as f:
            expected = "Basic " + base64.b64encode(f.read().strip().encode()).decode()
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        if self.path != "/user/localNetClient.swf" or self.headers.get("Authorization") != expected:
            self.send_response(401)
        else:
            with open(os.path.join(root, "user", "localNetClient.swf"), "wb") as f:
                f.write(body)
            self.send_response(200)
        self.send_header("Content-Length", "0")
        self.end_headers()

    def log_message(self, *args):
        pass


if __name__ == "__main__":
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=8080)
    parser.add_argument("--root", required=True)
    options = parser.parse_args()
    server = ThreadingHTTPServer((options.host, options.port), functools.partial(Router, directory=options.root))
    print("router on %s:%d" % (options.host, options.port), flush=True)
    server.serve_forever()
