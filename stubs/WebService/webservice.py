#!/usr/bin/env python3
"""Stands in for the outside web service that TaskWebService reads: a loopback HTTP server.

POST (any path): OAuth 2.0 token request, password grant; with the client id/secret and the
user/password it was started with it answers {"access_token": ..., "token_type": "bearer"}, else 401.
GET (any path) with "Authorization: Bearer <a token it issued>" and ?zoneId=&region=&from=&to=
(yyyy-MM-dd): the header line and the rows of its data file (CSV: ZoneId,Region,Date,...) of that
zone and region whose Date lies from..to; else 401 / 400.

Usage: webservice.py PORT DATA.csv CLIENT_ID CLIENT_SECRET USER PASSWORD
"""
import csv, http.server, json, secrets, sys, urllib.parse

port, data, client_id, client_secret, user, password = sys.argv[1:7]
tokens = set()


class Handler(http.server.BaseHTTPRequestHandler):
    def answer(self, status, body, kind="text/plain"):
        self.send_response(status)
        self.send_header("Content-Type", kind)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_POST(self):
        form = urllib.parse.parse_qs(self.rfile.read(int(self.headers.get("Content-Length", 0))).decode())
        given = {k: v[0] for k, v in form.items()}
        if given != {"grant_type": "password", "username": user, "password": password,
                     "client_id": client_id, "client_secret": client_secret}:
            return self.answer(401, b'{"error": "invalid_grant"}', "application/json")
        token = secrets.token_hex(16)
        tokens.add(token)
        self.answer(200, json.dumps({"access_token": token, "token_type": "bearer"}).encode(), "application/json")

    def do_GET(self):
        if self.headers.get("Authorization", "").removeprefix("Bearer ") not in tokens:
            return self.answer(401, b"unauthorised")
        q = {k: v[0] for k, v in urllib.parse.parse_qs(urllib.parse.urlsplit(self.path).query).items()}
        if not all(k in q for k in ("zoneId", "from", "to")):
            return self.answer(400, b"zoneId, from and to are needed")
        with open(data, newline="") as f:
            rows = list(csv.reader(f))
        lines = [rows[0]] + [r for r in rows[1:] if r[0] == q["zoneId"] and r[1] == q.get("region", "")
                             and q["from"] <= r[2] <= q["to"]]
        self.answer(200, "".join(",".join(r) + "\r\n" for r in lines).encode(), "text/csv")

    def log_message(self, *args):
        pass


http.server.ThreadingHTTPServer(("127.0.0.1", int(port)), Handler).serve_forever()
