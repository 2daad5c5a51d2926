# Stand-in for the Correios SIGEP web service (AtendeCliente, SOAP 1.1) whose consultaCEP the address
# screen calls (Endereco.GetCEPCorreio through the WSCorreio proxy). It answers a CEP found in
# ceps.json beside it (keys: the CEP's 8 digits) with its address, and any other with the SOAP fault
# the service gives for an unknown CEP.
# Usage: server.py ADDRESS PORT
import json
import os
import re
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

NS = 'http://cliente.bean.master.sigep.bsb.correios.com.br/'
ENVELOPE = ('<?xml version="1.0" encoding="UTF-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">'
            '<soap:Body>%s</soap:Body></soap:Envelope>')
with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), 'ceps.json'), encoding='utf-8') as f:
    CEPS = json.load(f)


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        request = self.rfile.read(int(self.headers.get('Content-Length') or 0)).decode('utf-8')
        m = re.search(r'<(?:\w+:)?cep[^>]*>([^<]*)</', request)
        cep = re.sub(r'\D', '', m.group(1)) if m else ''
        found = CEPS.get(cep)
        if found:
            fields = ''.join('<%s>%s</%s>' % (k, escape(found.get(k, '')), k)
                             for k in ('bairro', 'cep', 'cidade', 'complemento2', 'end', 'uf'))
            status, body = 200, '<ns2:consultaCEPResponse xmlns:ns2="%s"><return>%s</return></ns2:consultaCEPResponse>' % (NS, fields.replace('<cep></cep>', '<cep>%s</cep>' % cep))
        else:
            status, body = 500, ('<soap:Fault><faultcode>soap:Server</faultcode><faultstring>CEP NAO ENCONTRADO</faultstring>'
                                 '</soap:Fault>')
        data = (ENVELOPE % body).encode('utf-8')
        self.send_response(status)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)


address, port = sys.argv[1:3]
ThreadingHTTPServer((address, int(port)), Handler).serve_forever()
