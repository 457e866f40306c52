# STAND-IN for the licence portal that LicenciaActivacionPos (005) calls: it ALWAYS refuses.
# POST /api/licencia/teltarel/emitir answers 404 (no contract for that serie, so nothing is signed)
# and POST /api/licencia/validar answers vigente=false. It signs nothing and holds no key: the
# licence checks stay in force, and the program's own 30-day module demo is the way past the ceiling.
# python3 stubs/licencias/portal_licencias.py <port>; set TELTAREL_PORTAL_LICENCIAS=http://127.0.0.1:<port>
import json, sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

class Portal(BaseHTTPRequestHandler):
    def do_POST(self):
        self.rfile.read(int(self.headers.get("Content-Length") or 0))
        if self.path == "/api/licencia/validar":
            self.responder(200, {"vigente": False, "mensaje": "Este portal no confirma licencias."})
        else:
            self.responder(404, {"ok": False, "codigo": "SIN_CONTRATO"})

    def responder(self, estado, datos):
        cuerpo = json.dumps(datos).encode()
        self.send_response(estado)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(cuerpo)))
        self.end_headers()
        self.wfile.write(cuerpo)

ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Portal).serve_forever()
