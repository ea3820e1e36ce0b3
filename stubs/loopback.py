"""Shared part of the HTTP stand-ins in stubs/: UTF-8 replies, no request log, 127.0.0.1 only."""
import sys
from http.server import BaseHTTPRequestHandler, HTTPServer


class Handler(BaseHTTPRequestHandler):
    content_type = "text/plain; charset=utf-8"

    def reply(self, status, body):
        data = body.encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", self.content_type)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def log_message(self, format, *args):
        pass


def serve(handler):
    """Serves on 127.0.0.1 at the port given as the first command-line argument."""
    HTTPServer(("127.0.0.1", int(sys.argv[1])), handler).serve_forever()
