# STAND-IN for a network ticket printer (raw ESC/POS on TCP 9100, as ImpresionTicketRedPos
# sends it): every connection that sends bytes is one job, kept byte for byte in CARPETA/trabajo-NNNN.bin.
# Start: python3 stubs/impresora-red/impresora.py [port=9100] [carpeta=./trabajos]
import itertools, os, socketserver, sys, threading

PUERTO = int(sys.argv[1]) if len(sys.argv) > 1 else 9100
CARPETA = sys.argv[2] if len(sys.argv) > 2 else "trabajos"
os.makedirs(CARPETA, exist_ok=True)
numeros, candado = itertools.count(1), threading.Lock()


class Trabajo(socketserver.BaseRequestHandler):
    def handle(self):
        partes = []
        while True:
            datos = self.request.recv(65536)
            if not datos:
                break
            partes.append(datos)
        if not partes:
            return  # a connection that sent nothing is no job
        with candado:
            nombre = os.path.join(CARPETA, "trabajo-%04d.bin" % next(numeros))
        with open(nombre + ".tmp", "wb") as f:
            f.write(b"".join(partes))
        os.replace(nombre + ".tmp", nombre)


socketserver.ThreadingTCPServer.allow_reuse_address = True
socketserver.ThreadingTCPServer(("127.0.0.1", PUERTO), Trabajo).serve_forever()
