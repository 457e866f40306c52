# STAND-IN for the Kepler ERP web service that KeplerPos (005) posts to at kep_configuracion.url_base:
# the SOAP 1.1 newDocRequest (SOAPAction "NewDoc") that books a document, answered with <ok>, <doc>
# and <folio> (or <ok>0</ok><err>), and the form-POST cancellation of a booked document (suc, gen,
# nat, grupo, tipo, folio), answered {"ok":"1"} or {"ok":"0","err":...}. Only the given user and
# password get in. Folios run per suc/gen/nat/grupo/tipo; each booked document is kept as
# <folder>/<doc>.xml. python3 stubs/kepler/kepler.py <port> <user> <password> <folder>
import json, os, re, sys, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs

puerto, usuario, clave, carpeta = int(sys.argv[1]), sys.argv[2], sys.argv[3], sys.argv[4]
os.makedirs(carpeta, exist_ok=True)
candado, folios, documentos = threading.Lock(), {}, {}

def campo(xml, nombre):
    m = re.search("<%s>(.*?)</%s>" % (nombre, nombre), xml, re.S)
    return m.group(1) if m else ""

class Kepler(BaseHTTPRequestHandler):
    def do_POST(self):
        cuerpo = self.rfile.read(int(self.headers.get("Content-Length") or 0)).decode("utf-8")
        if "x-www-form-urlencoded" in self.headers.get("Content-Type", ""):
            self.cancelar({k: v[0] for k, v in parse_qs(cuerpo).items()})
        elif self.headers.get("SOAPAction", "").strip('"') == "NewDoc":
            self.alta(cuerpo)
        else:
            self.responder("text/plain", "Accion SOAP desconocida", 400)

    def alta(self, xml):
        if campo(xml, "user") != usuario or campo(xml, "pass") != clave:
            return self.soap("<ok>0</ok><err>Usuario o password del servicio web incorrectos</err>")
        llave = tuple(campo(xml, c) for c in ("k_sucursal", "k_genero", "k_naturaleza", "k_grupo", "k_tipo"))
        if not all(llave):
            return self.soap("<ok>0</ok><err>Faltan sucursal, genero, naturaleza, grupo o tipo</err>")
        with candado:
            folio = folios[llave] = folios.get(llave, 0) + 1
            doc = str(len(documentos) + 1)
            documentos[llave + (str(folio),)] = doc
            with open(os.path.join(carpeta, doc + ".xml"), "w", encoding="utf-8") as f:
                f.write(xml)
        self.soap("<ok>1</ok><doc>%s</doc><folio>%d</folio>" % (doc, folio))

    def cancelar(self, d):
        if d.get("user") != usuario or d.get("pass") != clave:
            return self.responder("application/json", json.dumps({"ok": "0", "err": "Usuario o password incorrectos"}))
        llave = tuple(d.get(c, "") for c in ("suc", "gen", "nat", "grupo", "tipo", "folio"))
        with candado:
            doc = documentos.pop(llave, None)
        if doc is None:
            return self.responder("application/json", json.dumps({"ok": "0", "err": "No existe ese documento"}))
        os.rename(os.path.join(carpeta, doc + ".xml"), os.path.join(carpeta, doc + ".cancelado.xml"))
        self.responder("application/json", json.dumps({"ok": "1"}))

    def soap(self, dentro):
        self.responder("text/xml; charset=utf-8", '<soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">'
                       "<soap:Body><newDocResponse>%s</newDocResponse></soap:Body></soap:Envelope>" % dentro)

    def responder(self, tipo, texto, estado=200):
        b = texto.encode("utf-8")
        self.send_response(estado)
        self.send_header("Content-Type", tipo)
        self.send_header("Content-Length", str(len(b)))
        self.end_headers()
        self.wfile.write(b)

ThreadingHTTPServer(("127.0.0.1", puerto), Kepler).serve_forever()
