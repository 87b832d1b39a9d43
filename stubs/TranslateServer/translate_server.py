# Stand-in for the Google Translate v2 REST endpoint, translating through Debian's apertium.
import gzip, json, subprocess, sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit

CODES = {"en": "eng", "es": "spa"}


class Handler(BaseHTTPRequestHandler):
    def answer(self, code, body):
        data = json.dumps(body).encode()
        self.send_response(code)
        self.send_header("Content-Type", "application/json; charset=UTF-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        body = (gzip.decompress(body) if self.headers.get("Content-Encoding") == "gzip" else body).decode()
        args = json.loads(body or "{}")
        if not urlsplit(self.path).path.rstrip("/").endswith("/v2"):
            return self.error(404, "Not Found", "notFound")
        q = args.get("q") or []
        q = [q] if isinstance(q, str) else q
        mode = f"{CODES.get(args.get('source'))}-{CODES.get(args.get('target'))}"
        modes = subprocess.run(["apertium", "-l"], capture_output=True, text=True).stdout.split()
        if mode not in modes:
            return self.error(400, f"Bad language pair: {args.get('source')}|{args.get('target')}", "badRequest")
        fmt = "html" if args.get("format") == "html" else "txt"
        out = [subprocess.run(["apertium", "-u", "-f", fmt, mode], input=t, capture_output=True, text=True, check=True).stdout.rstrip("\n")
               for t in q]
        self.answer(200, {"data": {"translations": [{"translatedText": t} for t in out]}})

    def error(self, code, message, reason):
        self.answer(code, {"error": {"code": code, "message": message,
                                     "errors": [{"message": message, "domain": "global", "reason": reason}]}})


ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
