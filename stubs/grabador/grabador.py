# STAND-IN for a Hikvision recorder's ISAPI text API, as VideoPos calls it, with HTTP Digest
# authentication (MD5, qop=auth; a 401 challenge first, as the recorder does):
#   GET /ISAPI/System/deviceInfo                   model, serial, firmware
#   GET /ISAPI/System/time                         the recorder's clock (this machine's)
#   GET /ISAPI/System/Video/inputs/channels        CANALES analog channels
#   GET /ISAPI/Streaming/channels/{N}01/picture    a JPEG snapshot of channel N, drawn by
#                                                  Debian's ffmpeg (a test pattern tinted per channel)
# Start: python3 stubs/grabador/grabador.py [port=8080] [user=admin] [password=clave] [channels=4]
import hashlib, http.server, re, secrets, subprocess, sys, time

PUERTO = int(sys.argv[1]) if len(sys.argv) > 1 else 8080
USUARIO = sys.argv[2] if len(sys.argv) > 2 else "admin"
CLAVE = sys.argv[3] if len(sys.argv) > 3 else "clave"
CANALES = int(sys.argv[4]) if len(sys.argv) > 4 else 4
REINO = "DS-7608NI-Q2"
NONCES = set()


def md5(t):
    return hashlib.md5(t.encode()).hexdigest()


def xml(raiz, cuerpo):
    return ('<?xml version="1.0" encoding="UTF-8"?>\n<%s version="2.0" xmlns="http://www.hikvision.com/ver20/XMLSchema">%s</%s>'
            % (raiz, cuerpo, raiz)).encode()


def foto(canal):
    return subprocess.run(["ffmpeg", "-v", "error", "-f", "lavfi", "-i", "testsrc=size=640x360:rate=1", "-frames:v", "1",
                           "-vf", "hue=h=%d" % (canal * 40), "-f", "mjpeg", "-"], capture_output=True, check=True).stdout


class Isapi(http.server.BaseHTTPRequestHandler):
    def autorizado(self):
        a = self.headers.get("Authorization", "")
        if not a.startswith("Digest "):
            return False
        p = dict((k, v1 or v2) for k, v1, v2 in re.findall(r'(\w+)=(?:"([^"]*)"|([^\s,]+))', a[7:]))
        if p.get("username") != USUARIO or p.get("nonce") not in NONCES or p.get("uri") != self.path:
            return False
        ha1, ha2 = md5("%s:%s:%s" % (USUARIO, REINO, CLAVE)), md5("%s:%s" % (self.command, p["uri"]))
        esperado = md5(":".join([ha1, p["nonce"], p.get("nc", ""), p.get("cnonce", ""), p.get("qop", ""), ha2]))
        return p.get("response") == esperado

    def responder(self, codigo, cuerpo, tipo="application/xml", encabezados=()):
        self.send_response(codigo)
        for k, v in encabezados:
            self.send_header(k, v)
        self.send_header("Content-Type", tipo)
        self.send_header("Content-Length", str(len(cuerpo)))
        self.end_headers()
        self.wfile.write(cuerpo)

    def do_GET(self):
        if not self.autorizado():
            nonce = secrets.token_hex(16)
            NONCES.add(nonce)
            return self.responder(401, xml("userCheck", "<statusValue>401</statusValue><statusString>Unauthorized</statusString>"),
                                  encabezados=[("WWW-Authenticate", 'Digest qop="auth", realm="%s", nonce="%s", stale="FALSE"' % (REINO, nonce))])
        ruta = self.path.split("?")[0]
        m = re.fullmatch(r"/ISAPI/Streaming/channels/(\d+)01/picture", ruta)
        if ruta == "/ISAPI/System/deviceInfo":
            self.responder(200, xml("DeviceInfo", "<deviceName>Grabador</deviceName><model>%s</model><serialNumber>%s0000000000</serialNumber>"
                                                  "<firmwareVersion>V4.30.000</firmwareVersion>" % (REINO, REINO)))
        elif ruta == "/ISAPI/System/time":
            z = time.strftime("%z")
            self.responder(200, xml("Time", "<timeMode>manual</timeMode><localTime>%s%s:%s</localTime><timeZone>CST+6:00:00</timeZone>"
                                            % (time.strftime("%Y-%m-%dT%H:%M:%S"), z[:3], z[3:])))
        elif ruta == "/ISAPI/System/Video/inputs/channels":
            canales = "".join("<VideoInputChannel><id>%d</id><inputPort>%d</inputPort><videoInputEnabled>true</videoInputEnabled>"
                              "<name>Camara %d</name></VideoInputChannel>" % (n, n, n) for n in range(1, CANALES + 1))
            self.responder(200, xml("VideoInputChannelList", canales))
        elif m and 1 <= int(m.group(1)) <= CANALES:
            self.responder(200, foto(int(m.group(1))), "image/jpeg")
        else:
            self.responder(404, xml("ResponseStatus", "<statusCode>4</statusCode><statusString>Invalid Operation</statusString>"))


http.server.ThreadingHTTPServer(("127.0.0.1", PUERTO), Isapi).serve_forever()
