# STAND-IN for Clip's card-terminal API (/f2f/pinpad/v1/payment) as ClipTerminalPos calls it,
# with the card the customer presents: the card holds SALDO pesos; a charge (amount + tip) that
# fits is APPROVED (auth_code, balance goes down), one that doesn't is DECLINED.
#   POST   /f2f/pinpad/v1/payment                          {amount, tip_amount, reference, serial_number_pos}
#   GET    /f2f/pinpad/v1/payment?pinpad_request_id=       {pinpad_request_id, status, auth_code, message}
#   DELETE /f2f/pinpad/v1/payment?pinpad_request_id=&serial_number_pos=
# Calls without "Authorization: Basic <token>" get 401. Point the code here with
# TELTAREL_CLIP_HOST=http://127.0.0.1:<port>.
# Start: python3 stubs/terminal-clip/terminal.py [port=8091] [saldo=1000]
import http.server, json, secrets, sys, threading, urllib.parse

PUERTO = int(sys.argv[1]) if len(sys.argv) > 1 else 8091
saldo = float(sys.argv[2]) if len(sys.argv) > 2 else 1000.0
RUTA = "/f2f/pinpad/v1/payment"
cobros, candado = {}, threading.Lock()


class Terminal(http.server.BaseHTTPRequestHandler):
    def responder(self, codigo, cuerpo):
        datos = json.dumps(cuerpo).encode()
        self.send_response(codigo)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(datos)))
        self.end_headers()
        self.wfile.write(datos)

    def pedido(self):
        url = urllib.parse.urlsplit(self.path)
        if url.path != RUTA:
            self.responder(404, {"message": "Not found"})
        elif not self.headers.get("Authorization", "").startswith("Basic ") or len(self.headers["Authorization"]) <= 6:
            self.responder(401, {"message": "Unauthorized"})
        else:
            return dict(urllib.parse.parse_qsl(url.query))

    def do_POST(self):
        global saldo
        if self.pedido() is None:
            return
        c = json.loads(self.rfile.read(int(self.headers.get("Content-Length", 0))) or b"{}")
        if not c.get("serial_number_pos") or float(c.get("amount", 0)) <= 0:
            return self.responder(400, {"message": "amount and serial_number_pos are required"})
        total = float(c["amount"]) + float(c.get("tip_amount", 0))
        with candado:
            id = secrets.token_hex(8)
            if total <= saldo:
                saldo -= total
                cobros[id] = {"status": "APPROVED", "auth_code": "%06d" % secrets.randbelow(10 ** 6), "message": "Aprobada"}
            else:
                cobros[id] = {"status": "DECLINED", "message": "Fondos insuficientes"}
            cobros[id].update(pinpad_request_id=id, serial_number_pos=c["serial_number_pos"], amount=total, reference=c.get("reference", ""))
        self.responder(201, {"pinpad_request_id": id, "status": "PENDING"})

    def do_GET(self):
        q = self.pedido()
        if q is not None:
            c = cobros.get(q.get("pinpad_request_id"))
            self.responder(200, c) if c else self.responder(404, {"message": "Payment request not found"})

    def do_DELETE(self):
        q = self.pedido()
        if q is None:
            return
        c = cobros.get(q.get("pinpad_request_id"))
        if not c or c["serial_number_pos"] != q.get("serial_number_pos"):
            return self.responder(404, {"message": "Payment request not found"})
        self.responder(200, c)


http.server.ThreadingHTTPServer(("127.0.0.1", PUERTO), Terminal).serve_forever()
