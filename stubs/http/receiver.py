#!/usr/bin/env python3
# Stand-in for the collection centre's web site that receives declarations by HTTP POST (ms.xml
# POST_URL, used by the Post and OneGate media) and serves the files of the upgrade, rates and
# ExtraInfo sites. Built on python3's http.server; listens on 127.0.0.1:PORT (default 8080).
#   GET  /path  serves the file FOLDER/path (404 if there is none)
#   POST /path  stores the request: each uploaded file of a multipart/form-data body as
#               FOLDER/received/<name>, the other form fields in FOLDER/received/<name>.fields, any
#               other body as FOLDER/received/post-<n>; answers 200 with a ticket: the number
#               of posts received so far (OneGate keeps it as the declarant's file's ticket)
# Usage: receiver.py FOLDER [PORT]
import email.parser, email.policy, http.server, os, sys

root = os.path.abspath(sys.argv[1])
port = int(sys.argv[2]) if len(sys.argv) > 2 else 8080
received = os.path.join(root, "received")
os.makedirs(received, exist_ok=True)


class Handler(http.server.SimpleHTTPRequestHandler):
    tickets = 0

    def __init__(self, *args, **kwargs):
        super().__init__(*args, directory=root, **kwargs)

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        kind = self.headers.get("Content-Type", "")
        if kind.startswith("multipart/form-data"):
            message = email.parser.BytesParser(policy=email.policy.HTTP).parsebytes(
                b"Content-Type: " + kind.encode() + b"\r\n\r\n" + body)
            fields = []
            for part in message.iter_parts():
                name = part.get_filename()
                if name:
                    with open(os.path.join(received, os.path.basename(name)), "wb") as f:
                        f.write(part.get_payload(decode=True))
                else:
                    fields.append("%s=%s" % (part.get_param("name", header="content-disposition"),
                                             part.get_payload(decode=True).decode("latin-1")))
            for part in message.iter_parts():
                if part.get_filename():
                    with open(os.path.join(received, os.path.basename(part.get_filename())) + ".fields", "w") as f:
                        f.write("\n".join(fields) + "\n")
        else:
            with open(os.path.join(received, "post-%d" % len(os.listdir(received))), "wb") as f:
                f.write(body)
        Handler.tickets += 1
        ticket = str(Handler.tickets).encode()
        self.send_response(200)
        self.send_header("Content-Type", "text/plain")
        self.send_header("Content-Length", str(len(ticket)))
        self.end_headers()
        self.wfile.write(ticket)


http.server.ThreadingHTTPServer(("127.0.0.1", port), Handler).serve_forever()
