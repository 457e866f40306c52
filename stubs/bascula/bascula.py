# STAND-IN for the scale's TCP bridge (serial-to-network) that BasculaPos reads over TCP
# (destination host:port, default 8899): on each "P" it answers one CR/LF frame
# "ST,GS,+0012.500kg" (unstable: "US,GS,...", which the code reads as Estable=False).
# What lies on the plate is the text file PLATO: a weight in kg, "U" after it for unstable.
# Start: python3 stubs/bascula/bascula.py [port=8899] [plato=./plato.txt]
import os, socketserver, sys

PUERTO = int(sys.argv[1]) if len(sys.argv) > 1 else 8899
PLATO = sys.argv[2] if len(sys.argv) > 2 else "plato.txt"


def trama():
    texto = open(PLATO).read().strip() if os.path.exists(PLATO) else "0"
    estable = not texto.upper().endswith("U")
    peso = float(texto.rstrip("uU") or 0)
    return ("%s,GS,%+09.3fkg\r\n" % ("ST" if estable else "US", peso)).encode("ascii")


class Puente(socketserver.BaseRequestHandler):
    def handle(self):
        while True:
            datos = self.request.recv(64)
            if not datos:
                return
            for _ in range(datos.count(b"P")):
                self.request.sendall(trama())


socketserver.ThreadingTCPServer.allow_reuse_address = True
socketserver.ThreadingTCPServer(("127.0.0.1", PUERTO), Puente).serve_forever()
