#!/usr/bin/env python3
"""HTTP stand-in for the web servers behind TelviZa.Core.Online (bug report, feedback, update check).

Every POST carries an HTML form (application/x-www-form-urlencoded). The stand-in answers from
what it is sent:
  - a form with fields  -> "200 OK" and, on the next line, the version this server was started
                           with (the update check reads it; the report dialogs only test "200 OK");
  - an empty or unreadable form -> "400 Bad Request: ...".
Each received form is appended as one JSON line ({"path":..., "form":{...}}) to --log, if given.

Start: python3 stubs/http/server.py [--port 8080] [--version 1.0.0.0] [--log forms.jsonl]
Port 0 (the default) picks a free port; the first line printed is the base address.
"""
import argparse
import json
import sys
import urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer


def main():
    parser = argparse.ArgumentParser(description=__doc__, formatter_class=argparse.RawDescriptionHelpFormatter)
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=0)
    parser.add_argument("--version", default="1.0.0.0", help="version named by the update answer")
    parser.add_argument("--log", help="file that gets one JSON line per received form")
    args = parser.parse_args()

    class Handler(BaseHTTPRequestHandler):
        def do_POST(self):
            length = int(self.headers.get("Content-Length") or 0)
            body = self.rfile.read(length).decode("utf-8", "replace")
            try:
                form = dict(urllib.parse.parse_qsl(body, keep_blank_values=True, strict_parsing=True))
            except ValueError as e:
                form, error = {}, str(e)
            else:
                error = "empty form"
            if form:
                if args.log:
                    with open(args.log, "a", encoding="utf-8") as f:
                        f.write(json.dumps({"path": self.path, "form": form}) + "\n")
                self.answer(200, "200 OK\n%s\n" % args.version)
            else:
                self.answer(400, "400 Bad Request: %s\n" % error)

        def answer(self, code, text):
            data = text.encode("utf-8")
            self.send_response(code)
            self.send_header("Content-Type", "text/plain; charset=utf-8")
            self.send_header("Content-Length", str(len(data)))
            self.end_headers()
            self.wfile.write(data)

        def log_message(self, fmt, *a):
            sys.stderr.write("%s %s\n" % (self.address_string(), fmt % a))

    server = ThreadingHTTPServer((args.host, args.port), Handler)
    print("http://%s:%d/" % server.server_address[:2], flush=True)
    try:
        server.serve_forever()
    except KeyboardInterrupt:
        pass


if __name__ == "__main__":
    main()
