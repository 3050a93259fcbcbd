# Loopback HTTP peer of the TelveRen tests (python3's http.server): GET /hello answers a text with a header,
# POST answers "got <body>", /digest always asks for digest authentication, anything else is 404.
import sys
from http.server import HTTPServer, BaseHTTPRequestHandler


class Handler(BaseHTTPRequestHandler):
    def reply(self, code, body, headers=()):
        self.send_response(code)
        for k, v in headers:
            self.send_header(k, v)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        if self.path == "/hello":
            self.reply(200, b"hello from python", [("X-Peer", "http_peer")])
        elif self.path == "/digest":
            self.reply(401, b"", [("WWW-Authenticate", 'Digest realm="peer", nonce="4711", qop="auth"')])
        else:
            self.reply(404, b"not found")

    def do_POST(self):
        self.reply(200, b"got " + self.rfile.read(int(self.headers.get("Content-Length", 0))))


HTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
