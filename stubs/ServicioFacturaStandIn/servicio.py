#!/usr/bin/env python3
"""Stand-in for the e-invoice service (it can't be had here).

Answers GET <FAC_URL><DIRECCIONCDC><cdc> with the JSON of ResponseConsulta, from a document file
read again on each request, so that a run can change a document's state. The file maps each CDC
to its fields, e.g. {"0180...": {"estadoFactura": "VERIFICADO", "mensaje": "Aprobado",
"operationid": 77, "xml": "<rDE>...</rDE>"}}. An unknown CDC gets 404.

    python3 servicio.py --port 8085 --documentos documentos.json
"""
import argparse
import json
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer


def main():
    parser = argparse.ArgumentParser()
    parser.add_argument('--port', type=int, default=8085)
    parser.add_argument('--documentos', required=True)
    args = parser.parse_args()

    class Consulta(BaseHTTPRequestHandler):
        def do_GET(self):
            cdc = self.path.rstrip('/').rsplit('/', 1)[-1]
            try:
                with open(args.documentos, encoding='utf-8') as archivo:
                    documento = json.load(archivo).get(cdc)
            except FileNotFoundError:
                documento = None
            if documento is None:
                self.send_error(404, 'CDC desconocido')
                return
            cuerpo = json.dumps(dict(documento, cdc=cdc)).encode('utf-8')
            self.send_response(200)
            self.send_header('Content-Type', 'application/json; charset=utf-8')
            self.send_header('Content-Length', str(len(cuerpo)))
            self.end_headers()
            self.wfile.write(cuerpo)

    ThreadingHTTPServer(('127.0.0.1', args.port), Consulta).serve_forever()


if __name__ == '__main__':
    main()
