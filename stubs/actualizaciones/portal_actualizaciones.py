# STAND-IN for the maker's update portal that ActualizacionPos / ActualizacionServidorPos (005) ask:
# GET /api/actualizacion/<product> offers the newest package in its folder named
# "<product with dashes>-<version>.<ext>" (e.g. TELTAREL-Servidor-Linux-3.800.tar.gz) with its
# version, size, SHA-256 and download url (GET /paquetes/<file>); 404 when the folder has none.
# The packages are whatever the run puts there. python3 stubs/actualizaciones/portal_actualizaciones.py
# <port> <folder>; set TELTAREL_PORTAL=http://127.0.0.1:<port>
import hashlib, json, os, re, sys, time
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import unquote

puerto, carpeta = int(sys.argv[1]), sys.argv[2]

def version(v):
    return [int(p) for p in re.findall(r"\d+", v)]

class Portal(BaseHTTPRequestHandler):
    def do_GET(self):
        ruta = unquote(self.path)
        if ruta.startswith("/paquetes/") and os.path.isfile(os.path.join(carpeta, os.path.basename(ruta))):
            with open(os.path.join(carpeta, os.path.basename(ruta)), "rb") as f:
                return self.responder(200, "application/octet-stream", f.read())
        if not ruta.startswith("/api/actualizacion/"):
            return self.responder(404, "text/plain", b"")
        producto = ruta[len("/api/actualizacion/"):]
        patron = re.compile(re.escape(producto.replace(" ", "-")) + r"-(\d[\d.]*\d)\.(exe|tar\.gz|tgz)$")
        hallados = [(m.group(1), n) for n in os.listdir(carpeta) for m in [patron.match(n)] if m]
        if not hallados:
            return self.responder(404, "text/plain", b"")
        ver, nombre = max(hallados, key=lambda h: version(h[0]))
        archivo = os.path.join(carpeta, nombre)
        with open(archivo, "rb") as f:
            datos = f.read()
        oferta = {"producto": producto, "version": ver, "titulo": producto + " " + ver, "notas": "",
                  "url": "http://127.0.0.1:%d/paquetes/%s" % (puerto, nombre), "tamano_bytes": len(datos),
                  "sha256": hashlib.sha256(datos).hexdigest(),
                  "publicada_en": time.strftime("%Y-%m-%dT%H:%M:%S", time.localtime(os.path.getmtime(archivo)))}
        self.responder(200, "application/json", json.dumps(oferta).encode())

    def responder(self, estado, tipo, cuerpo):
        self.send_response(estado)
        self.send_header("Content-Type", tipo)
        self.send_header("Content-Length", str(len(cuerpo)))
        self.end_headers()
        self.wfile.write(cuerpo)

ThreadingHTTPServer(("127.0.0.1", puerto), Portal).serve_forever()
