# Stand-in for the IBGE localities API (servicodados.ibge.gov.br/api/v1/localidades/...) from which the
# address screen downloads a state's municipalities (Endereco.DownIBGEMunicipios). It answers
# GET /api/v1/localidades/estados/<UF>/municipios with the municipalities of municipios.json beside it
# ({"UF": [{"id": IBGE code, "nome": name}, ...]}), as the service does: a JSON list, empty for a UF
# it does not know.
# Usage: server.py ADDRESS PORT
import json
import os
import re
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), 'municipios.json'), encoding='utf-8') as f:
    MUNICIPIOS = json.load(f)


class Handler(BaseHTTPRequestHandler):
    def do_GET(self):
        m = re.fullmatch(r'/api/v1/localidades/estados/(\w+)/municipios/?', self.path.split('?')[0])
        status = 200 if m else 404
        data = json.dumps(MUNICIPIOS.get(m.group(1).upper(), []) if m else {'message': 'Not Found'}, ensure_ascii=False).encode('utf-8')
        self.send_response(status)
        self.send_header('Content-Type', 'application/json; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)


address, port = sys.argv[1:3]
ThreadingHTTPServer((address, int(port)), Handler).serve_forever()
