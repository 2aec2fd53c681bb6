#!/usr/bin/env python3
"""STAND-IN for the maker's meeting media server, which can't be had here.

Speaks the plain protocol of stubs/meetingserver/protocol.md with the FluorineFx stand-in: one JSON
object a line over TCP. Keeps, per meeting (the last segment of the connect URI), who is connected
and who has been, and the transcript bytes the host sends, which it writes to
DATA/<meeting>.transcript. The host is the client whose connect argument has Permissions.Host;
a guest's connect argument carries ClientType and UserName (and dsKey, else one is made).

    python3 meeting_server.py --port 1935 --data /tmp/meetings
"""
import argparse, json, os, socketserver, threading, time

lock = threading.Lock()
meetings = {}  # meeting id -> {"users": {cid: record}, "clients": {cid: Client}, "host": cid}
next_cid = [0]


def now_ms():
    return int(time.time() * 1000)


class Client(socketserver.StreamRequestHandler):
    def send(self, message):
        data = (json.dumps(message) + "\n").encode()
        with self.send_lock:
            self.wfile.write(data)
            self.wfile.flush()

    def call(self, method, *args):
        self.send({"call": method, "args": list(args)})

    def handle(self):
        self.send_lock = threading.Lock()
        first = json.loads(self.rfile.readline() or "{}")
        if "connect" not in first:
            return
        info = (first.get("args") or [{}])[0] or {}
        self.meeting_id = first["connect"].rstrip("/").split("/")[-1]
        with lock:
            next_cid[0] += 1
            self.cid = str(next_cid[0])
            m = meetings.setdefault(self.meeting_id, {"users": {}, "clients": {}, "host": None})
            is_host = bool((info.get("Permissions") or {}).get("Host"))
            record = {"UserName": info.get("UserName", ""), "Browser": info.get("Browser", ""),
                      "chatGroupID": 0, "FPVersion": info.get("FPVersion", ""),
                      "ip": self.client_address[0], "OS": info.get("OS", ""),
                      "dsKey": info.get("dsKey") or "guest-" + self.cid, "tmjoined": now_ms()}
            if is_host:
                m["host"] = self.cid
            else:
                record["ClientType"] = info.get("ClientType", "guest")
            m["users"][self.cid] = record
            m["clients"][self.cid] = self
        self.send({"status": {"level": "status", "code": "NetConnection.Connect.Success",
                              "description": "Connection succeeded."}})
        if is_host:
            self.call("receiveInitMeetVars", self.present(m), m["users"], {}, {}, self.cid, [], False, False, False)
        else:
            self.to_host(m, "receiveUserList", self.present(m))
        try:
            for line in self.rfile:
                message = json.loads(line)
                value = self.answer(m, message.get("call"), message.get("args") or [])
                if message.get("id") is not None:
                    self.send({"result": message["id"], "value": value})
        except OSError:
            pass  # the client went away
        finally:
            with lock:
                m["clients"].pop(self.cid, None)
                m["users"][self.cid]["tmstop"] = now_ms()
            if not is_host:
                self.to_host(m, "deleteUser", self.cid)

    @staticmethod
    def present(m):
        with lock:
            return [{"chatGroupID": 0, "chatGroupName": "Main", "label": m["users"][cid]["UserName"], "data": cid}
                    for cid in m["clients"]]

    @staticmethod
    def to_host(m, method, *args):
        host = m["clients"].get(m["host"])
        if host is not None:
            host.call(method, *args)

    def answer(self, m, method, args):
        path = os.path.join(DATA, self.meeting_id + ".transcript")
        with lock:
            if method in ("handleStenoDirect", "handleBridgeData"):
                with open(path, "ab") as f:
                    f.write(bytes(args[0]))
            elif method == "clearSteno":
                open(path, "wb").close()
            elif method == "setUserName":
                m["users"][self.cid]["UserName"] = args[0]
            elif method == "getSingleUser":
                record = m["users"].get(str(args[0]))
                return dict(record, id=str(args[0])) if record else None
            elif method == "recentAttendees":
                return {cid: dict(u, id=cid) for cid, u in m["users"].items() if "ClientType" in u}
        return None  # noStream, stillHere and anything else: nothing to answer


if __name__ == "__main__":
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=1935)
    parser.add_argument("--data", default=".")
    options = parser.parse_args()
    DATA = options.data
    os.makedirs(DATA, exist_ok=True)
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    with socketserver.ThreadingTCPServer((options.host, options.port), Client) as server:
        print("meeting server on %s:%d" % (options.host, options.port), flush=True)
        server.serve_forever()
